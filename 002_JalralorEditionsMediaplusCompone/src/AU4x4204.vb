' Grades an Excel exercise through the plugin base class's lifecycle. PreInit checks the
' application and saves user settings into pioUserParameters. Init copies the exercise workbook
' into the working folder and opens it. InitComplete adds a hidden JALRALOR name and saves.
' PreTest checks the workbook's state and its comments, Test scores the trainee's work on the
' first sheet, and TestComplete closes files and restores the settings saved in PreInit. Each
' lifecycle step and check function handles errors the same way: a WindowsApplicationException
' passes through unchanged, and any other exception is wrapped with that step's number from
' enuExceptionNumber, logged, and rethrown.
Imports Microsoft.Office.Interop.Excel
Imports System.Reflection

Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools


Friend Class AU4x4204
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

#Region "Exceptions numbers constants"
    ''' <summary>
    ''' Each catch block sets one of these numbers as ErrorNumber on the wrapping
    ''' WindowsApplicationException, so a logged error shows which lifecycle step or check failed.
    ''' Keeping the values distinct keeps those failures apart.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU4x4204_PreInit_Error = 2004991
        AU4x4204_Init_Error = 2004992
        AU4x4204_InitComplete_Error = 2004993
        AU4x4204_PreTest_Error = 2004994
        AU4x4204_Test_Error = 2004995
        AU4x4204_TestComplete_Error = 2004997
        AU4x4204_checkCellA1_Error = 2004998
        AU4x4204_checkOtherCell_Error = 2004999
        AU4x4204_checkAlignmentCell_Error = 2005000
        AU4x4204_checkFontCell_Error = 2005001
        AU4x4204_checkBorderCell_Error = 2005002
        AU4x4204_checkPropertiesCell_Error = 2005003
        AU4x4204_checkCellH1_Error = 2005004
        AU4x4204_checkRangeName_Error = 2005005
    End Enum
#End Region

#Region "Membres"
    'Variable stockant les réglages de l'utilisateur
    Private pioUserParameters As Tools.UserParameters
#End Region

    '*********************************************************************************************
    'Nom           : Guid (inherited)(key)
    'Description   : Retourne l'identifiant de la prestation.
    'Entree        : 
    'Sortie        : Guid de la prestation
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    '*********************************************************************************************
    'Nom           : Paths
    'Description   : Chemins utilisés par la prestation.
    'Entree        : 
    'Sortie        : Component.Paths
    Protected Property Paths() As Component.Paths
        Get
            ' Reads the pioPaths field, which this class does not declare, cast to
            ' Component.Paths. CType throws InvalidCastException if the field holds an
            ' incompatible type, and a lifecycle step would then wrap that with its own error
            ' number.
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            ' Writes back to the same pioPaths field, so later reads through this property, and
            ' any other use of pioPaths, see the new value.
            pioPaths = value
        End Set
    End Property

#Region "Public Sub"
    '*********************************************************************************************
    'Nom           : PreInit  (inherited)
    'Description   : Avant d'entrer en temps de mesure hors travaux, initialisation 
    '                des objets utilisés lors de l'execution de la prestation et affectation 
    '                de la valeur de retour
    '                Cette fonction est suivie d'un temps de mesure hors travaux
    'Entree        : 
    'Sortie        : Ok ou KoPrimary ou KoSecondary
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        ' Opens a trace section that is closed with FinTrace on each exit path. That is why every
        ' early return and catch block below repeats the FinTrace call.
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        Try
            'Vérification que la version du logiciel soit la bonne.
            'PreInitXXXX est un fichier de code généré automatiquement par Studio
            'en fonction des question posées lors du test des logiciels (voir Studio).
            Dim iReadyState As AssignedUnit.ReadyState
            ' If the application fails IsValidApplication, its ReadyState is returned as is and
            ' the remaining steps are skipped. In that case pioUserParameters stays Nothing when
            ' TestComplete later restores settings from it.
            iReadyState = My.Component.PreInit.IsValidApplication(Resources)
            If iReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return iReadyState
            End If

            ' Runs the shared preparation for the application process named in the resources,
            ' before the user settings are read.
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)

            'Sauvegarde des valeurs actuelles des paramètres utilsateur qui seront modifiés pour être restaurés à la fin de la prestation 
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)

        Catch iWinAppExc As WindowsApplicationException
            ' An exception that is already a WindowsApplicationException is rethrown with a bare
            ' Throw, so its own error number and stack trace are kept.
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception becomes the InnerException of a new WindowsApplicationException.
            ' It is tagged with this step's number, logged through Trace.TraceError, and then
            ' thrown.
            Dim iWinAppExc As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType().ToString(), ex)
            iWinAppExc.ErrorNumber = AU4x4204.enuExceptionNumber.AU4x4204_PreInit_Error
            Trace.TraceError("Error : " + iWinAppExc.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw iWinAppExc
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

        ' The base class's PreInit decides the returned ReadyState only after all the steps above
        ' have succeeded.
        Return MyBase.PreInit()
    End Function

    '*********************************************************************************************
    'Nom           : Init  (inherited)
    'Description   : Initialisation des objets utilisés lors de l'execution de la prestation et 
    '                affectation de la valeur de retour de l'étape.
    'Entree        : 
    'Sortie        : Ok ou KoPrimary ou KoSecondary
    Public Overrides Function Init() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")

        Dim iFolderInfos As FolderInfos
        Dim iFileInfos As FileInfos
        Dim iWbSource As Workbook = Nothing
        Try
            ' The copy job goes from the source file folder to the working folder given by
            ' Paths(Resources). PreTest and TestComplete use the same Paths(Resources) expression
            ' to find the copy again.
            iFolderInfos = New FolderInfos
            iFolderInfos.SourceFolder = Paths.SourceFilePath
            iFolderInfos.DestinationFolder = Paths(Resources)

            ' A single source and destination name pair taken from the resources. The copy is
            ' written under File_DestinationName_1, which is the name PreTest later looks up.
            iFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            iFolderInfos.FileInfosList.Add(iFileInfos)

            'Méthode permettant de copier un ou plusieurs fichiers d'un dossier creer manuellement vers un autre dossier
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(iFolderInfos)

            ' Opens the copy, not the original, by joining the working folder with the destination
            ' name. GetFullPath turns the joined path into an absolute one.
            iWbSource = My.Component.ApplicationManager.Application.Workbooks.Open(IO.Path.GetFullPath(IO.Path.Combine(iFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            iWbSource.Activate()
            ' Hides the cell comment indicators across the whole application, so the markers of
            ' the commented cells that PreTest checks are not displayed.
            My.Component.ApplicationManager.Application.DisplayCommentIndicator = XlCommentDisplayMode.xlNoIndicator

            'L'instruction iWbSource.Activate() met bien la feuille de calcul demandée au premier plan, mais provoque une
            'restauration de la fenêtre (qui était anciennement maximisée) à plus petite échelle, et c'est la raison pour 
            'laquelle on teste la nullité de la variable iWbSource, et où l'on maximise la fenêtre active.
            If iWbSource IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = XlWindowState.xlMaximized
            End If

            ' The final setup receives the source path and the full path of the exercise folder
            ' under the personal folder.
            My.Component.Init.FinalTasks(Resources, Paths.SourceFilePath, IO.Path.GetFullPath(IO.Path.Combine(Paths.PersonalFolder, Resources.JalralorExerciseFolder)))

        Catch iWinAppExc As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim iWinAppExc As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType().ToString(), ex)
            iWinAppExc.ErrorNumber = enuExceptionNumber.AU4x4204_Init_Error
            Trace.TraceError("Error : " + iWinAppExc.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw iWinAppExc
        Finally
            ' The local references are dropped on every path, including after an exception.
            iWbSource = Nothing
            iFileInfos = Nothing
            iFolderInfos = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")

        ' The base class result is returned only once the working copy is open and set up.
        Return MyBase.Init()
    End Function

    '*********************************************************************************************
    'Nom           : InitComplete  (inherited)
    'Description   : Utilisé si un temps de traveaux est necessaire pour terminer l'execution de 
    '                l'étape. A la fin de cette étape un temps de travaux se déclanchera si la
    '                propriete Travaux[] du fichier plugin xml a la valeur true.
    'Entree        : 
    'Sortie        : Ok ou KoPrimary ou KoSecondary
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        Dim iSheet As Worksheet = Nothing
        Dim iRange As Range = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        Try
            ' With no workbook open, no name is added and nothing is saved, and the method still
            ' ends with the base class result.
            If My.Component.ApplicationManager.Application.Workbooks.Count > 0 Then
                ' Sheets(1) is the first sheet, because Excel collections start at 1. The active
                ' workbook here is expected to be the one Init opened and activated.
                iSheet = My.Component.ApplicationManager.Application.ActiveWorkbook.Sheets(1)
                iRange = iSheet.Range("H1:I1")
                ' The third argument of Names.Add is Visible, so JALRALOR is added as a hidden
                ' name on H1:I1 of the first sheet. checkRangeName later passes only if this name
                ' refers to $A$1:$B$1.
                My.Component.ApplicationManager.Application.ActiveWorkbook.Names.Add("JALRALOR", iRange, False)
                ' Saving writes the hidden name into the working copy on disk, so checkRangeName
                ' finds it in the file the trainee edits.
                My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
            End If

        Catch iWinAppExc As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            ' The message text matches Init's, but the error number is specific to InitComplete,
            ' and that number is what tells the two steps apart in the log.
            Dim iWinAppExc As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType().ToString(), ex)
            iWinAppExc.ErrorNumber = enuExceptionNumber.AU4x4204_InitComplete_Error
            Trace.TraceError("Error : " + iWinAppExc.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw iWinAppExc
        Finally
            iSheet = Nothing
            iRange = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")

        Return MyBase.InitComplete()
    End Function


#Region "PreTest"
    '*********************************************************************************************
    'Nom           : PreTest  (inherited)
    'Description   : Avant d'entrer en temps de mesure hors travaux, on peut effectue des test 
    '                sur la machine pour verifier le bon deroulement du test. Par exemple
    '                on verifie que toutes les propriétés necessaires à la mesure sont correctement 
    '                initialisées.
    '                Cette fonction est suivie d'un temps de mesure hors travaux
    'Entree        : 
    'Sortie        : Ok ou KoPrimary ou KoSecondary
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        Dim iReadyState As AssignedUnit.ReadyState
        Dim iWbSource As Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        Try
            ' The checks run in a fixed order, and the first ReadyState that is not Ok is returned
            ' unchanged. No later check runs after a failure.
            iReadyState = My.Component.PreTest.CommonTasks(Resources)
            If iReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return iReadyState
            End If

            ' Brings the application to the front before the edit-mode check and the workbook
            ' lookups.
            My.Component.ApplicationManager.Activate()

            iReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If iReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return iReadyState
            End If

            ' iWbSource goes in as Nothing. The path is the working copy that Init opened, built
            ' from the same Paths(Resources) and File_DestinationName_1.
            iReadyState = My.Component.PreTest.GetWorkBook(Resources, iWbSource, IO.Path.GetFullPath(IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If iReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return iReadyState
            End If

            ' This check looks the workbook up by its file name rather than through the iWbSource
            ' reference.
            iReadyState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If iReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return iReadyState
            End If

            iReadyState = My.Component.PreTest.IsWorkBookActive(Resources, iWbSource)
            If iReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return iReadyState
            End If

            iReadyState = My.Component.PreTest.IsSheetNumberOK(Resources, iWbSource)
            If iReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return iReadyState
            End If

            iReadyState = My.Component.PreTest.IsSheetsNameOK(Resources, iWbSource, 0)
            If iReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return iReadyState
            End If
            ' IsCommentOK is called for five cells: E12 and L11 on sheet 1, and D11 on sheets 2, 3
            ' and 4. These calls tie PreTest to the layout of the exercise file.
            iReadyState = My.Component.PreTest.IsCommentOK(Resources, iWbSource, 1, "E12")
            If iReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return iReadyState
            End If
            iReadyState = My.Component.PreTest.IsCommentOK(Resources, iWbSource, 1, "L11")
            If iReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return iReadyState
            End If
            iReadyState = My.Component.PreTest.IsCommentOK(Resources, iWbSource, 2, "D11")
            If iReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return iReadyState
            End If
            iReadyState = My.Component.PreTest.IsCommentOK(Resources, iWbSource, 3, "D11")
            If iReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return iReadyState
            End If
            iReadyState = My.Component.PreTest.IsCommentOK(Resources, iWbSource, 4, "D11")
            If iReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return iReadyState
            End If
        Catch iWinAppExc As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim iWinAppExc As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType().ToString(), ex)
            iWinAppExc.ErrorNumber = enuExceptionNumber.AU4x4204_PreTest_Error
            Trace.TraceError("Error : " + iWinAppExc.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw iWinAppExc
        Finally
            ' Only the local reference is cleared; the workbook itself stays open for Test.
            iWbSource = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

        Return MyBase.PreTest()
    End Function
#End Region


#Region "Test"
    '*********************************************************************************************
    'Nom           : Test (inherited)
    'Description   : Cette fonction de test est partagée avec un module de la dll JalralorStudioCms dont le
    '                nom en francais peut etre trouve dans le fichier Presentation.xml propre à un Plugin 
    '                d'unité affectee (Assigned Unit). Cette précision sert pour l'ajout ou la
    '                restructuration des éléments de test (voir la documentation de Studio
    '                'Structuration de l'application et  Assignation des éléments de test'). A titre 
    '                indicatif le nom est souvent : AssignedUnit.Test.
    'Entree        : 
    'Sortie        : Resultat<Int32> via l'argument result. Ok ou KoPrimary ou KoSecondary
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState


        'Declaration
        Dim oCell As Range = Nothing
        Dim oSheet As Worksheet = Nothing
        Dim oStudioComment As Range = Nothing
        Dim oWorkbook As Workbook = Nothing
        Dim oRangeA50 As Range = Nothing


        'Initialisation
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()
        ' Read outside the Try, this is the workbook later passed to checkCellH1 for the name
        ' check. The sheet below is fetched through ActiveWorkbook again.
        oWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook

        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")

        Try
            ' All of the cell checks in Test use the first sheet of the active workbook.
            oSheet = My.Component.ApplicationManager.Application.ActiveWorkbook.Sheets(1)
            oCell = oSheet.Range("A1")

            'Test A
            If checkCellA1(oCell) = False Then
                ' An error in the trainee's work is reported only through result, as score 0 and a
                ' resource message, while the returned ReadyState stays Ok. Exceptions are used
                ' for failures of the run itself.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Test B.
            If checkOtherCell(oSheet.Range("B1")) = False Or checkOtherCell(oSheet.Range("C1")) = False Then
                ' VB's Or does not short-circuit, so both B1 and C1 are checked before the
                ' condition is decided. A failure on either cell gives Html_Response_B.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Test D : cellule H1.
            oCell = oSheet.Range("H1")
            ' Trailing spaces are removed from H1's text only, and both sides are lowered. For
            ' example, H1 showing "Abc  " against a resource value "ABC" matches, and the test
            ' ends with Html_Response_C, the only branch that uses that message.
            If oCell.Text.ToString.ToLower.TrimEnd() = Resources.GetStringValue("Var_CellValue").ToLower Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                'Démarrage test D2
                If checkCellH1(oCell, oWorkbook) = False Then
                    ' Reached only when H1 does not show Var_CellValue. checkCellH1 additionally
                    ' requires H1 to be empty and checks the JALRALOR name.
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_B")
                    TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            End If

            '----------------- commentaire studio --------------------------------
            oStudioComment = oSheet.Range("Z1")
            ' A50 carries the same general note as Z1, and both are required below.
            oRangeA50 = oSheet.Range("A50")

            ' Both notes must equal Comment_General. NoteText with Missing arguments returns the
            ' cell's note text, and a mismatch on either Z1 or A50 fails the test.
            If (oStudioComment.NoteText(Missing.Value, Missing.Value, Missing.Value) = Resources.GetStringValue("Comment_General")) = False Or
            (oRangeA50.NoteText(Missing.Value, Missing.Value, Missing.Value) = Resources.GetStringValue("Comment_General")) = False Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' The score of 100 is reached only when every check above has passed.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch iWinAppExc As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim iWinAppExc As New WindowsApplicationException("Une erreur est survenue durant la phase de test de la classe : " + Me.GetType().ToString(), ex)
            iWinAppExc.ErrorNumber = enuExceptionNumber.AU4x4204_Test_Error
            Trace.TraceError("Error : " + iWinAppExc.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw iWinAppExc
        Finally
            oWorkbook = Nothing
            oSheet = Nothing
            oCell = Nothing
            oRangeA50 = Nothing
            oStudioComment = Nothing
        End Try

        'Retour du test OK
        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        ' This is the same Ok state the failure branches return; only result tells a pass from a
        ' fail.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function
#End Region

#Region "TestComplete"
    '*********************************************************************************************
    'Nom           : TestComplete  (inherited)
    'Description   : Elements devant etre passes pour finaliser le test :
    '                - fermeture des fichiers et des applications ouverts (provenant du formateur ou
    '                  du "stagiaire"
    '                - restauration des propriete de l'application ayant été modifiées, restaurées
    '                  à leurs valeurs par défaut.
    '                - suppression des fichiers temporaires et du stagiaire
    'Entree        : 
    'Sortie        : Ok ou KoPrimary ou KoSecondary
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState


        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try
            'Fermeture de tous les fichiers sources ou modèles s'ils ont été ouverts
            Dim iReadyState As AssignedUnit.ReadyState
            ' CommonTasks decides whether cleanup goes ahead. Ok continues. None triggers a
            ' fallback sweep of the Jalralor folders and then returns None. Any other state is
            ' returned at once.
            iReadyState = My.Component.TestComplete.CommonTasks(Resources)

            If iReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If iReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim iReadyStateClose As AssignedUnit.ReadyState
                    ' If the fallback sweep itself fails, its state is returned instead of None.
                    iReadyStateClose = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)

                    If iReadyStateClose.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return iReadyStateClose
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return iReadyState
            End If

            ' The same edit-mode check PreTest uses; files are closed only after it returns Ok.
            iReadyState = My.Component.PreTest.IsInEditMode(Resources)

            If iReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return iReadyState
            End If

            ' The working file, argument 1, is closed before the other files and before settings
            ' are restored.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            iReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If iReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return iReadyState
            End If

            'Restauration des réglages utilisateurs
            My.Component.TestComplete.RestoreParamUser(Resources, Paths.SourceFilePath, pioUserParameters)

            ' This final sweep runs after RestoreParamUser, so the settings saved in PreInit are
            ' put back before the last files in the working and template folders are closed.
            iReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)

            If iReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return iReadyState
            End If

        Catch iWinAppExc As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim iWinAppExc As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType().ToString(), ex)
            iWinAppExc.ErrorNumber = enuExceptionNumber.AU4x4204_TestComplete_Error
            Trace.TraceError("Error : " + iWinAppExc.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw iWinAppExc
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

        Return MyBase.TestComplete()
    End Function
#End Region


#End Region

#Region "Private Sub"

#Region "checkCellA1"
    '*********************************************************************************************
    'Nom           : checkCellA1
    'Description   : Test sur la cellule A1.
    'Entree        : oCell<Excel.Range>
    'Sortie        : bool
    Private Function checkCellA1(ByVal oCell As Range) As Boolean

        TraceHelp.DebutTrace(Me.GetType().ToString(), "checkCellA1")

        Try
            ' A1 must pass four format checks and then hold Var_CellValue. The first failing check
            ' returns False and skips the rest.
            If checkAlignmentCell(oCell) = False Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "checkCellA1", "False")
                Return False
            End If

            If checkFontCell(oCell) = False Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "checkCellA1", "False")
                Return False
            End If

            If checkBorderCell(oCell) = False Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "checkCellA1", "False")
                Return False
            End If

            If checkPropertiesCell(oCell) = False Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "checkCellA1", "False")
                Return False
            End If

            ' A1's displayed Text is compared, not its Value, so the number format applied to A1
            ' also affects this match.
            If oCell.Text.ToString.TrimEnd.ToLower <> Resources.GetStringValue("Var_CellValue").ToLower Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "checkCellA1", "False")
                Return False
            End If

        Catch iWinAppExc As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "checkCellA1")
            Throw
        Catch ex As Exception
            Dim iWinAppExc As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction checkCellA1 de la classe : " + Me.GetType().ToString(), ex)
            iWinAppExc.ErrorNumber = enuExceptionNumber.AU4x4204_checkCellA1_Error
            Trace.TraceError("Error : " + iWinAppExc.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "checkCellA1")
            Throw iWinAppExc
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "checkCellA1", "True")
        Return True

    End Function
#End Region

#Region "checkOtherCell"
    '*********************************************************************************************
    'Nom           : checkOtherCell
    'Description   : Test sur les bordures et les propriétés de la cellule B1 ou C1.
    'Entree        : oCell<Excel.Range>
    'Sortie        : bool
    Private Function checkOtherCell(ByVal oCell As Range) As Boolean

        TraceHelp.DebutTrace(Me.GetType().ToString(), "checkOtherCell")

        Try
            ' B1 and C1 receive only the border and property checks, not the alignment, font and
            ' text checks applied to A1.
            If checkBorderCell(oCell) = False Then
                Return False
            End If

            If checkPropertiesCell(oCell) = False Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "checkOtherCell", "False")
                Return False
            End If

        Catch iWinAppExc As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "checkOtherCell")
            Throw
        Catch ex As Exception
            ' oCell.Address puts the failing cell into the message, which tells B1 from C1 in the
            ' log.
            Dim iWinAppExc As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction checkOtherCell(" + oCell.Address + ") de la classe : " + Me.GetType().ToString(), ex)
            iWinAppExc.ErrorNumber = enuExceptionNumber.AU4x4204_checkOtherCell_Error
            Trace.TraceError("Error : " + iWinAppExc.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "checkOtherCell")
            Throw iWinAppExc
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "checkOtherCell", "True")
        Return True


    End Function
#End Region

#Region "checkAlignmentCell"
    '*********************************************************************************************
    'Nom           : checkAlignmentCell
    'Description   : Test sur l'alignement de la cellule A1.
    'Entree        : oCell<Excel.Range>
    'Sortie        : bool
    Private Function checkAlignmentCell(ByVal oCell As Range) As Boolean

        ' Two accepted number formats are read from the resources, and the cell passes the format
        ' part if it matches either one.
        Dim iNumberFormat As String = Resources.GetStringValue("Var_NumberFormat")
        Dim iNumberFormatFr As String = Resources.GetStringValue("Var1_NumberFormat")

        TraceHelp.DebutTrace(Me.GetType().ToString(), "checkAlignmentCell")

        Try
            ' VB gives And a higher precedence than Or, so this reads as: (format differs from
            ' both) Or not general horizontal Or not bottom vertical Or wrapped Or not horizontal
            ' orientation. For example, a cell with the second format, general horizontal, bottom
            ' vertical, no wrap and horizontal orientation makes every term False and passes.
            If (oCell.NumberFormat.ToString = iNumberFormat) = False And (oCell.NumberFormat.ToString = iNumberFormatFr) = False Or
            CInt(oCell.HorizontalAlignment) <> XlHAlign.xlHAlignGeneral Or CInt(oCell.VerticalAlignment) <> XlVAlign.xlVAlignBottom Or
            Convert.ToBoolean(oCell.WrapText) <> False Or CInt(oCell.Orientation) <> XlOrientation.xlHorizontal Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "checkAlignmentCell", "False")
                Return False
            End If

        Catch iWinAppExc As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "checkAlignmentCell")
            Throw
        Catch ex As Exception
            Dim iWinAppExc As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction checkAlignmentCell(" + oCell.Address + ") de la classe : " + Me.GetType().ToString(), ex)
            iWinAppExc.ErrorNumber = enuExceptionNumber.AU4x4204_checkAlignmentCell_Error
            Trace.TraceError("Error : " + iWinAppExc.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "checkAlignmentCell")
            Throw iWinAppExc
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "checkAlignmentCell", "True")
        Return True
    End Function
#End Region

#Region "checkFontCell"
    '*********************************************************************************************
    'Nom           : checkFontCell
    'Description   : Test sur la police de la cellule A1.
    'Entree        : oCell<Excel.Range>
    'Sortie        : bool
    Private Function checkFontCell(ByVal oCell As Range) As Boolean

        TraceHelp.DebutTrace(Me.GetType().ToString(), "checkFontCell")


        Try
            ' Any single mismatch fails. Name and size must equal the resource strings; bold,
            ' italic, strikethrough, superscript and subscript must be off; underline must be
            ' none. Size is compared as text, so a size of 11 gives "11". ColorIndex is cast to
            ' XlColorIndex and turned into text, which yields the member name for a defined value
            ' such as xlColorIndexAutomatic and the plain number otherwise. Var_FontColorIndex is
            ' matched against that text.
            If oCell.Font.Name.ToString <> Resources.GetStringValue("Var_FontName") Or Convert.ToBoolean(oCell.Font.Bold) <> False Or
            Convert.ToBoolean(oCell.Font.Italic) <> False Or oCell.Font.Size.ToString <> Resources.GetStringValue("Var_FontSize") Or
            Convert.ToBoolean(oCell.Font.Strikethrough) <> False Or Convert.ToBoolean(oCell.Font.Superscript) <> False Or
            Convert.ToBoolean(oCell.Font.Subscript) <> False Or CInt(oCell.Font.Underline) <> XlUnderlineStyle.xlUnderlineStyleNone Or
            CType(CInt(oCell.Font.ColorIndex), XlColorIndex).ToString <> Resources.GetStringValue("Var_FontColorIndex") Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "checkFontCell", "False")
                Return False
            End If

        Catch iWinAppExc As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "checkFontCell")
            Throw
        Catch ex As Exception
            Dim iWinAppExc As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction checkFontCell(" + oCell.Address + ") de la classe : " + Me.GetType().ToString(), ex)
            iWinAppExc.ErrorNumber = enuExceptionNumber.AU4x4204_checkFontCell_Error
            Trace.TraceError("Error : " + iWinAppExc.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "checkFontCell")
            Throw iWinAppExc
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "checkFontCell", "True")
        Return True
    End Function
#End Region

#Region "checkBorderCell"
    '*********************************************************************************************
    'Nom           : checkBorderCell
    'Description   : Test sur les bordures de la cellule A1, B1, C1 ou H1.
    'Entree        : oCell<Excel.Range>
    'Sortie        : bool
    Private Function checkBorderCell(ByVal oCell As Range) As Boolean

        TraceHelp.DebutTrace(Me.GetType().ToString(), "checkBorderCell")
        Dim oBorders As Borders = Nothing

        Try
            ' The cell's Borders collection is read once and then indexed by edge.
            oBorders = oCell.Borders
            ' Every compared edge must match. The right edge is tested on LineStyle only, and the
            ' left, top and bottom edges on Weight as text and on ColorIndex. Any one mismatch
            ' returns False.
            If oBorders(XlBordersIndex.xlEdgeLeft).Weight.ToString <> Resources.GetStringValue("Var_FontColorIndex") Or
            CInt(oBorders(XlBordersIndex.xlEdgeLeft).ColorIndex) <> XlLineStyle.xlLineStyleNone Or
            CInt(oBorders(XlBordersIndex.xlEdgeRight).LineStyle) <> XlLineStyle.xlLineStyleNone Or
            oBorders(XlBordersIndex.xlEdgeTop).Weight.ToString <> Resources.GetStringValue("Var_FontColorIndex") Or
            CInt(oBorders(XlBordersIndex.xlEdgeTop).ColorIndex) <> XlLineStyle.xlLineStyleNone Or
            oBorders(XlBordersIndex.xlEdgeBottom).Weight.ToString <> Resources.GetStringValue("Var_FontColorIndex") Or
            CInt(oBorders(XlBordersIndex.xlEdgeBottom).ColorIndex) <> XlLineStyle.xlLineStyleNone Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "checkBorderCell", "False")
                Return False
            End If

        Catch iWinAppExc As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "checkBorderCell")
            Throw
        Catch ex As Exception
            Dim iWinAppExc As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction checkBorderCell(" + oCell.Address + ") de la classe : " + Me.GetType().ToString(), ex)
            iWinAppExc.ErrorNumber = enuExceptionNumber.AU4x4204_checkBorderCell_Error
            Trace.TraceError("Error : " + iWinAppExc.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "checkBorderCell")
            Throw iWinAppExc
        Finally
            oBorders = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "checkBorderCell", "True")
        Return True
    End Function
#End Region

#Region "checkPropertiesCell"
    '*********************************************************************************************
    'Nom           : checkPropertiesCell
    'Description   : Test sur les propriétés de la cellule A1, B1 ou C1.
    'Entree        : oCell<Excel.Range>
    'Sortie        : bool
    Private Function checkPropertiesCell(ByVal oCell As Range) As Boolean

        TraceHelp.DebutTrace(Me.GetType().ToString(), "checkPropertiesCell")

        Try
            ' And binds tighter than Or, so the cell fails when it is unlocked, or its formula is
            ' hidden, or its fill is neither the Var_InteriorColorIndex name nor xlColorIndexNone.
            ' For example, a locked cell with a visible formula and no fill passes, because the
            ' last term is False.
            If Convert.ToBoolean(oCell.Locked) <> True Or Convert.ToBoolean(oCell.FormulaHidden) <> False Or
            CType(CInt(oCell.Interior.ColorIndex), XlColorIndex).ToString <> Resources.GetStringValue("Var_InteriorColorIndex") And
            CInt(oCell.Interior.ColorIndex) <> XlColorIndex.xlColorIndexNone Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "checkPropertiesCell", "False")
                Return False
            End If

        Catch iWinAppExc As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "checkPropertiesCell")
            Throw
        Catch ex As Exception
            Dim iWinAppExc As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction checkPropertiesCell(" + oCell.Address + ") de la classe : " + Me.GetType().ToString(), ex)
            iWinAppExc.ErrorNumber = enuExceptionNumber.AU4x4204_checkPropertiesCell_Error
            Trace.TraceError("Error : " + iWinAppExc.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "checkPropertiesCell")
            Throw iWinAppExc
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "checkPropertiesCell", "True")
        Return True

    End Function
#End Region

#Region "checkCellH1"
    '*********************************************************************************************
    'Nom           : checkCellH1
    'Description   : Test sur la cellule H1.
    'Entree        : oCell<Excel.Range>
    '                oWorkbook<Excel.Workbook>
    'Sortie        : bool
    Private Function checkCellH1(ByVal oCell As Range, ByVal oWorkbook As Workbook) As Boolean

        TraceHelp.DebutTrace(Me.GetType().ToString(), "checkCellH1")
        Dim oBorders As Borders = Nothing


        Try
            ' H1 must first pass the same border check applied to A1, B1 and C1.
            If checkBorderCell(oCell) = False Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "checkCellH1", "False")
                Return False
            End If
            ' The displayed text must be empty, so any value left in H1 fails, even one that did
            ' not match Var_CellValue in Test.
            If oCell.Text.ToString <> "" Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "checkCellH1", "False")
                Return False
            End If
            ' FontStyle is the style text Excel reports for the cell, compared with Var_FontStyle
            ' exactly as it stands.
            If oCell.Font.Name.ToString <> Resources.GetStringValue("Var_FontName") Or oCell.Font.FontStyle.ToString <> Resources.GetStringValue("Var_FontStyle") Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "checkCellH1", "False")
                Return False
            End If

            oBorders = oCell.Borders
            ' A second, stricter border test: all four edges, the right one included, must have no
            ' line style.
            If CInt(oBorders(XlBordersIndex.xlEdgeLeft).LineStyle) <> XlLineStyle.xlLineStyleNone Or
            CInt(oBorders(XlBordersIndex.xlEdgeRight).LineStyle) <> XlLineStyle.xlLineStyleNone Or
            CInt(oBorders(XlBordersIndex.xlEdgeTop).LineStyle) <> XlLineStyle.xlLineStyleNone Or
            CInt(oBorders(XlBordersIndex.xlEdgeBottom).LineStyle) <> XlLineStyle.xlLineStyleNone Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "checkCellH1", "False")
                Return False
            End If

            ' The workbook-level name check runs last, so it is reached only for an H1 that passed
            ' every cell check.
            If checkRangeName(oWorkbook) = False Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "checkCellH1", "False")
                Return False
            End If

        Catch iWinAppExc As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "checkCellH1")
            Throw
        Catch ex As Exception
            Dim iWinAppExc As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction checkCellH1 de la classe : " + Me.GetType().ToString(), ex)
            iWinAppExc.ErrorNumber = enuExceptionNumber.AU4x4204_checkCellH1_Error
            Trace.TraceError("Error : " + iWinAppExc.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "checkCellH1")
            Throw iWinAppExc
        Finally
            oBorders = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "checkCellH1", "True")
        Return True

    End Function
#End Region

#Region "checkRangeName"
    '*********************************************************************************************
    'Nom           : checkRangeName
    'Description   : Test sur la plage de données nommée JALRALOR, qui doit faire référence
    '                à la plage A1:B1.
    'Entree        : oWorkbook<Excel.Workbook>
    'Sortie        : bool
    Private Function checkRangeName(ByVal oworkbook As Workbook) As Boolean

        TraceHelp.DebutTrace(Me.GetType().ToString(), "checkRangeName")
        Dim oName As Name = Nothing

        Try
            ' With no names in the workbook, or with no name called JALRALOR, this check passes.
            ' Only an existing JALRALOR name can fail it.
            If oworkbook.Names.Count > 0 Then
                ' Each name in the workbook is visited, but only a name called exactly JALRALOR is
                ' tested further.
                For Each oName In oworkbook.Names
                    If oName.Name = "JALRALOR" Then
                        ' InStr returns 0 when the text is absent. Only the $A$1:$B$1 part of the
                        ' RefersTo formula is matched, so the sheet part of the reference is not
                        ' compared.
                        If InStr(1, oName.RefersTo.ToString, "$A$1:$B$1") = 0 Then
                            TraceHelp.FinTrace(Me.GetType().ToString(), "checkRangeName", "False")
                            Return False
                        End If
                    End If
                Next
            End If

        Catch iWinAppExc As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "checkRangeName")
            Throw
        Catch ex As Exception
            Dim iWinAppExc As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction checkRangeName de la classe : " + Me.GetType().ToString(), ex)
            iWinAppExc.ErrorNumber = enuExceptionNumber.AU4x4204_checkRangeName_Error
            Trace.TraceError("Error : " + iWinAppExc.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "checkRangeName")
            Throw iWinAppExc
        Finally
            oName = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "checkRangeName", "True")
        Return True
    End Function
#End Region

#End Region

End Class
