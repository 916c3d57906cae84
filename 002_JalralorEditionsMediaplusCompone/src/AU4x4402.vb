' Runs one graded Excel exercise through the plug-in lifecycle of PreInit, Init, InitComplete,
' PreTest, Test and TestComplete. PreInit validates the application and keeps the user's
' parameters in pioUserParameters; TestComplete later restores them, so the two must run in that
' order on the same instance. Init copies the source workbook into the destination folder and
' opens that copy. PreTest checks the workbook's state, and Test scores the chart's size and
' position as 0 or 100. Every phase pairs DebutTrace with FinTrace, passes
' WindowsApplicationException through unchanged, and wraps any other exception with the phase's
' own error number.
Option Explicit On
Option Strict On
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp
''' <summary>Classe de la tâche 4x4402</summary>
Class AU4x4402
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager
#Region " Exceptions Number "
    ''' <summary>Enumere les exceptions</summary>
    Friend Enum enuExceptionNumber
        ''' <summary>
        ''' Each value is the ErrorNumber given to the wrapped exception of one phase, in lifecycle
        ''' order from PreInit to TestComplete; the Catch blocks convert it with CInt, so the
        ''' numbers must stay within Integer range.
        ''' </summary>
        AU4x4402_PreInit_Error = 2005216
        AU4x4402_Init_Error = 2005217
        AU4x4402_InitComplete_Error = 2005218
        AU4x4402_PreTest_Error = 2005219
        AU4x4402_Test_Error = 2005220
        AU4x4402_TestComplete_Error = 2005221
    End Enum
#End Region

#Region " Properties "

    ''' <summary>GUID interface Manager</summary>
    ''' <remarks> Doit être la même que celle du registre</remarks>
    Overrides ReadOnly Property Guid() As System.Guid
        Get
            Guid = New System.Guid()
        End Get
    End Property

    ''' <summary> Propriétés des répertoires </summary>
    Protected Shadows Property Paths() As Component.Paths

        Set(ByVal Chemins As Component.Paths)
            ' Stores the value in pioPaths. The getter reads it back through CType, so a value
            ' that is not a Component.Paths only fails when it is read, with an
            ' InvalidCastException.
            pioPaths = Chemins
        End Set

        Get
            Return CType(pioPaths, Component.Paths)
        End Get

    End Property

#End Region

#Region " Methods"

    ''' <summary>Choix des actions à exécuter lors de la phase pre-init</summary>
    Public Overrides Function PreInit() As ReadyState

        ' Every exit path below, whether an early return, a rethrow or the normal end, calls
        ' FinTrace with the same name, so each trace start has a matching end.
        DebutTrace(Me.GetType().ToString, "PreInit")

        Try

            Dim resultReadyState As ReadyState

            ' Validation comes first. A non-OK state goes back to the caller unchanged, so
            ' CommonTasks does not run and no parameters are saved.
            resultReadyState = My.Component.PreInit.IsValidApplication(Resources)

            If resultReadyState.ReadyState <> ReadyState.enuReadyState.OK Then
                FinTrace(Me.GetType().ToString, "PreInit")
                Return resultReadyState
            End If

            ' After the common tasks, the Paths.SourceFilePath parameters are saved into
            ' pioUserParameters; TestComplete passes that field to RestoreParamUser, so it stays
            ' Nothing if PreInit failed before that point.
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)

            ' Sauvegarde les paramètres
            pioUserParameters = My.Component.PreInit.SaveParamUser( _
            Resources _
            , Paths.SourceFilePath)


        Catch exp As WindowsApplicationException
            FinTrace(Me.GetType().ToString, "PreInit")
            ' A bare Throw rethrows with the original stack, and an exception that is already
            ' wrapped is not wrapped a second time or logged again with TraceError.
            Throw
        Catch exp As Exception
            ' The original exception becomes the inner exception, so its details survive in the
            ' wrapper that is logged and thrown.
            Dim erreur = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), exp)
            erreur.ErrorNumber = CInt(enuExceptionNumber.AU4x4402_PreInit_Error)
            Trace.TraceError("Error : " & erreur.ToString())
            FinTrace(Me.GetType().ToString, "PreInit")
            Throw erreur
        End Try

        FinTrace(Me.GetType().ToString, "PreInit")
        ' The base PreInit is reached only when every step above succeeded, and its state is what
        ' the caller receives.
        Return MyBase.PreInit()

    End Function

    ''' <summary>Choix des actions à exécuter lors de la phase init</summary>
    Public Overrides Function Init() As ReadyState

        DebutTrace(Me.GetType().ToString, "Init")

        Dim infoFichier As Client.Plugin.Base.Component.FileInfos
        Dim infosRepertoire As Client.Plugin.Base.Component.FolderInfos
        Dim Classeur As Microsoft.Office.Interop.Excel.Workbook = Nothing

        Try

            ' One FolderInfos describes the copy from Paths.SourceFilePath to the folder given by
            ' Paths(Resources); later phases rebuild the same destination path from
            ' Paths(Resources).
            infosRepertoire = New Client.Plugin.Base.Component.FolderInfos()
            infosRepertoire.SourceFolder = Paths.SourceFilePath
            infosRepertoire.DestinationFolder = Paths(Resources)

            ' The source and destination file names come from the resource keys File_SourceName_1
            ' and File_DestinationName_1, and this single entry is the only file copied.
            infoFichier = New Client.Plugin.Base.Component.FileInfos( _
                    CType(Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("File_SourceName_1") _
                    , CType(Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("File_DestinationName_1"))
            infosRepertoire.FileInfosList.Add(infoFichier)
            ' The copy must finish before Open, because the workbook opened is the copy in the
            ' destination folder, not the source file.
            Client.Plugin.Base.Component.FileSystem.FileCopy(infosRepertoire)

            'On ouvre le classeur
            Classeur = My.Component.ApplicationManager.Application.Workbooks.Open(IO.Path.GetFullPath(System.IO.Path.Combine(infosRepertoire.DestinationFolder _
            , CType(Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("File_DestinationName_1"))))

            ' The cast to _Workbook selects the Activate method, because on the Workbook interop
            ' interface the name also refers to an event.
            CType(Classeur, Microsoft.Office.Interop.Excel._Workbook).Activate()

            ' Turns off comment indicators for the whole Excel application, not only for this
            ' workbook.
            My.Component.ApplicationManager.Application.DisplayCommentIndicator = Microsoft.Office.Interop.Excel.XlCommentDisplayMode.xlNoIndicator

            If Not Classeur Is Nothing Then
                ' ActiveWindow is the window of the workbook just activated, so it is that window
                ' that gets maximized.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            ' Fin de l'initialisation
            My.Component.Init.FinalTasks(Resources, Paths.SourceFilePath _
            , IO.Path.GetFullPath(IO.Path.Combine(CType(Paths, Client.Plugin.Interfaces.V1.Component.Paths).PersonalFolder _
            , Resources.JalralorExerciseFolder)))

        Catch exp As WindowsApplicationException
            FinTrace(Me.GetType().ToString, "Init")
            Throw

        Catch exp As Exception
            Dim erreur = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " _
            & Me.GetType().ToString(), exp)
            erreur.ErrorNumber = CInt(enuExceptionNumber.AU4x4402_Init_Error)
            Trace.TraceError("Error : " & erreur.ToString())
            FinTrace(Me.GetType().ToString, "Init")
            Throw erreur

        Finally
            ' The Finally block clears these references on success and on failure alike. It drops
            ' only the COM reference; the workbook itself stays open in Excel.
            Classeur = Nothing
            infoFichier = Nothing
            infosRepertoire = Nothing
        End Try

        FinTrace(Me.GetType().ToString, "Init")

        Return MyBase.Init()

    End Function

    ''' <summary> Choix des actions à exécuter lors de la phase initComplete </summary>
    Public Overrides Function InitComplete() As ReadyState

        DebutTrace(Me.GetType().ToString, "InitComplete")

        Try

        ' Sauvegarde syst.
        If My.Component.ApplicationManager.Application.Workbooks.Count > 0 Then
            ' The Count guard skips the save when no workbook is open. Otherwise ActiveWorkbook is
            ' saved, which is normally the copy activated in Init.
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
        End If

        Catch exp As WindowsApplicationException
            FinTrace(Me.GetType().ToString, "InitComplete")
            Throw
        Catch exp As Exception
            ' The message text is the same as in Init; only ErrorNumber tells this phase apart.
            Dim erreur = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), exp)
            erreur.ErrorNumber = CInt(enuExceptionNumber.AU4x4402_InitComplete_Error)
            Trace.TraceError("Error : " & erreur.ToString())
            FinTrace(Me.GetType().ToString, "InitComplete")
            Throw erreur
        End Try

        FinTrace(Me.GetType().ToString, "InitComplete")

        Return MyBase.InitComplete()

    End Function

    ''' <summary> Choix des actions à exécuter lors de la phase PreTest </summary>
    Public Overrides Function PreTest() As ReadyState

        DebutTrace(Me.GetType().ToString, "PreTest")

        Dim resultReadyState As ReadyState
        Dim Classeur As Microsoft.Office.Interop.Excel.Workbook = Nothing

        Try

            ' PreTest is a chain of guards. The first non-OK state is returned at once and every
            ' later check is skipped, so the order of the checks decides which failure gets
            ' reported.
            resultReadyState = My.Component.PreTest.CommonTasks(Resources)

            If resultReadyState.ReadyState <> ReadyState.enuReadyState.OK Then
                FinTrace(Me.GetType().ToString, "PreTest")
                Return resultReadyState
            End If

            ' Excel is activated before the edit-mode check and before the workbook is looked up.
            My.Component.ApplicationManager.Activate()

            'Test si mode édition
            resultReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If resultReadyState.ReadyState <> ReadyState.enuReadyState.OK Then
                FinTrace(Me.GetType().ToString, "PreTest")
                Return resultReadyState
            End If

            ' Le classeur est'il ouvert, si oui le récuperer sinon le créer
            resultReadyState = My.Component.PreTest.GetWorkBook( _
                     Resources _
                     , Classeur _
                     , IO.Path.GetFullPath(IO.Path.Combine(Paths(Resources), CType(Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("File_DestinationName_1"))))
            If resultReadyState.ReadyState <> ReadyState.enuReadyState.OK Then
                FinTrace(Me.GetType().ToString, "PreTest")
                Return resultReadyState
            End If

            ' Test si classeur Caché
            resultReadyState = My.Component.PreTest.IsWorkBookHide( _
                    Resources _
                    , CType(Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("File_DestinationName_1"))

            If resultReadyState.ReadyState <> ReadyState.enuReadyState.OK Then
                FinTrace(Me.GetType().ToString, "PreTest")
                Return resultReadyState
            End If

            ' Test si classeur Active
            resultReadyState = My.Component.PreTest.IsWorkBookActive( _
                    Resources _
                    , Classeur)

            If resultReadyState.ReadyState <> ReadyState.enuReadyState.OK Then
                FinTrace(Me.GetType().ToString, "PreTest")
                Return resultReadyState
            End If
            ' Test si le nombre de feuilles est correct
            resultReadyState = My.Component.PreTest.IsSheetNumberOK( _
                    Resources _
                    , Classeur)
            If resultReadyState.ReadyState <> ReadyState.enuReadyState.OK Then
                FinTrace(Me.GetType().ToString, "PreTest")
                Return resultReadyState
            End If

            ' Test si le nom des feuilles est correct
            resultReadyState = My.Component.PreTest.IsSheetsNameOK( _
                     Resources _
                     , Classeur _
                     , 0)
            If resultReadyState.ReadyState <> ReadyState.enuReadyState.OK Then
                FinTrace(Me.GetType().ToString, "PreTest")
                Return resultReadyState
            End If

            ' Test si le commentaire est ok dans la cellule I9
            resultReadyState = My.Component.PreTest.IsCommentOK( _
                       Resources _
                       , Classeur _
                       , 1 _
                       , "I9")
            If resultReadyState.ReadyState <> ReadyState.enuReadyState.OK Then
                FinTrace(Me.GetType().ToString, "PreTest")
                Return resultReadyState
            End If

            ' Test si le graphique est ok
            resultReadyState = My.Component.PreTest.IsChartOK( _
                       Resources _
                       , Classeur _
                       , 1)
            ' The chart is checked here before Test reads ChartObjects on Sheets(1).
            If resultReadyState.ReadyState <> ReadyState.enuReadyState.OK Then
                FinTrace(Me.GetType().ToString, "PreTest")
                Return resultReadyState
            End If

        Catch exp As WindowsApplicationException
            FinTrace(Me.GetType().ToString, "PreTest")
            Throw
        Catch exp As Exception
            Dim erreur = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " _
            & Me.GetType().ToString(), exp)
            erreur.ErrorNumber = CInt(enuExceptionNumber.AU4x4402_PreTest_Error)
            Trace.TraceError("Error : " & erreur.ToString())
            FinTrace(Me.GetType().ToString, "PreTest")
            Throw erreur

        Finally
            ' Clears the workbook reference even when an early Return leaves the Try block.
            Classeur = Nothing
        End Try

        FinTrace(Me.GetType().ToString, "PreTest")
        ' The base PreTest runs only after all eight checks have returned OK.
        Return MyBase.PreTest()

    End Function

    ''' <summary> Choix des actions à exécuter lors de la phase Test </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState

        Dim Classeur As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim Feuille As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim graphique As Microsoft.Office.Interop.Excel.ChartObjects = Nothing
        ' This helper only converts the decimal separator of the expected chart sizes read from
        ' resources.
        Dim outils As Tools.Common = New Tools.Common()

        ' result is ByRef and is replaced before the Try block, so the caller already holds a
        ' fresh Result even if a later step throws.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result()

        ' Récupération du classeur actif à la fin de l'action de l'élève
        Classeur = My.Component.ApplicationManager.Application.ActiveWorkbook

        DebutTrace(Me.GetType().ToString, "Test")

        ' Si le graphique n'a pas la bonne taille

        Try

            ' Sheets(1) is the first sheet, because Excel collections start at 1. If that sheet is
            ' a chart sheet the cast throws, and the Catch below reports it as Test_Error.
            Feuille = CType(Classeur.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet)
            ' ChartObjects() without an index returns the whole collection, and its Width, Height,
            ' Left and Top are what the rules below check.
            graphique = CType(Feuille.ChartObjects(), Microsoft.Office.Interop.Excel.ChartObjects)

            ' The size is compared as text, not as numbers. A Width of 360.0 gives "360", which
            ' matches "360" but not "360.00", so the resource value must be written exactly as
            ' ToString writes it once its separator is converted. Size is checked before position,
            ' so a chart that is both wrongly sized and misplaced gets Html_Response_A.
            If graphique.Width.ToString <> outils.convertDecimalSeparator(CType(Resources, Client.Plugin.Base.V1.ResourceManager) _
            .GetStringValue("Var_WidthChart")) _
            Or graphique.Height.ToString <> outils.convertDecimalSeparator(CType(Resources, Client.Plugin.Base.V1.ResourceManager) _
                .GetStringValue("Var_HeightChart")) Then

                ' A wrong answer is a normal result: the score is 0 with a resource message, and
                ' the state is still OK rather than an exception.
                result.Score = 0
                result.Message = CType(Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("Html_Response_A")
                FinTrace(Me.GetType().ToString, "Test", "Html_Response_A")
                Return (New ReadyState(ReadyState.enuReadyState.OK))

            End If

            ' Si le graphique est situé dans l'angle superieur gauche
            If graphique.Left > 10 Or graphique.Top > 10 Then

                ' The position rule allows at most 10 points from the top-left corner. For
                ' example, Left 5 with Top 12 fails with Html_Response_B, while Left 10 with Top
                ' 10 passes.
                result.Score = 0
                result.Message = CType(Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("Html_Response_B")
                FinTrace(Me.GetType().ToString, "Test", "Html_Response_B")
                Return (New ReadyState(ReadyState.enuReadyState.OK))

            End If

            'Le test est validé à 100 % s'il n'y a d'erreurs ni de pénalités
            result.Score = 100
            ' Full marks are given only when both the size and the position rules pass.
            result.Message = Resources.HtmlWellDone

        Catch exp As WindowsApplicationException
            FinTrace(Me.GetType().ToString, "Test")
            Throw
        Catch exp As Exception
            Dim erreur = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " _
            & Me.GetType().ToString(), exp)
            erreur.ErrorNumber = CInt(enuExceptionNumber.AU4x4402_Test_Error)
            Trace.TraceError("Error : " & erreur.ToString())
            FinTrace(Me.GetType().ToString, "Test")
            Throw erreur

        Finally
            ' The Finally block also runs on the two early Returns above, so the references are
            ' cleared on every path.
            Classeur = Nothing
            Feuille = Nothing
            graphique = Nothing
            outils = Nothing
        End Try

        ' The trace reads "Ok" only on the full-marks path; the early returns trace the response
        ' key instead.
        FinTrace(Me.GetType().ToString, "Test", "Ok")
        ' The method returns OK directly, so the base Test is never called.
        Return (New ReadyState(ReadyState.enuReadyState.OK))

    End Function

    ''' <summary> Choix des actions à exécuter lors de la phase TestComplete </summary>
    Public Overrides Function TestComplete() As ReadyState

        DebutTrace(Me.GetType().ToString, "TestComplete")

        Dim resultReadyState As ReadyState

        Try

            ' A non-OK state from CommonTasks ends the phase. When that state is None, the files
            ' in the Paths(Resources) and template folders are closed first, and a failed close
            ' returns the closing state in place of None.
            resultReadyState = My.Component.TestComplete.CommonTasks(Resources)

            If (resultReadyState.ReadyState <> ReadyState.enuReadyState.OK) Then

                If resultReadyState.ReadyState = ReadyState.enuReadyState.None Then

                    Dim fermetureReadyState As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources) _
                    , Resources)

                    If fermetureReadyState.ReadyState <> ReadyState.enuReadyState.OK Then
                        FinTrace(Me.GetType().ToString, "TestComplete")
                        Return fermetureReadyState
                    End If

                End If

                FinTrace(Me.GetType().ToString, "TestComplete")
                ' Any non-OK state, including None after a successful close, goes back unchanged,
                ' and the restore steps below are skipped.
                Return resultReadyState
            End If

            'Test si mode édition
            resultReadyState = My.Component.PreTest.IsInEditMode(Resources)
            ' The same edit-mode check as in PreTest runs again before any workbook is closed.
            If resultReadyState.ReadyState <> ReadyState.enuReadyState.OK Then
                FinTrace(Me.GetType().ToString, "TestComplete")
                Return resultReadyState
            End If

            'Ferme tout classeur ouvert par l'élève et ayant le même nom que celui utilisé pour le test (fichier de travail)

            My.Component.TestComplete.CloseWorkingFile( _
                Resources _
                , 1)

            ' Ferme les classeurs ouverts
            resultReadyState = My.Component.TestComplete.CloseOtherFiles( _
            Resources)
            ' The state of CloseOtherFiles is examined here; RestoreParamUser then runs with the
            ' pioUserParameters saved in PreInit.
            If resultReadyState.ReadyState <> ReadyState.enuReadyState.OK Then
                FinTrace(Me.GetType().ToString, "TestComplete")
                Return resultReadyState
            End If

            ' Remet les paramètres utilisateurs
            My.Component.TestComplete.RestoreParamUser( _
            Resources _
            , Paths.SourceFilePath _
            , pioUserParameters)

            'ferme toutes les fenêtre des dossier de travail du stagiaire
            resultReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources) _
                     , Resources)

            ' A second full close of the working folders runs after the parameters are restored,
            ' and its failure state is returned as is.
            If resultReadyState.ReadyState <> ReadyState.enuReadyState.OK Then
                FinTrace(Me.GetType().ToString, "TestComplete")
                Return resultReadyState
            End If

        Catch exp As WindowsApplicationException
            FinTrace(Me.GetType().ToString, "TestComplete")
            Throw
        Catch exp As Exception
            Dim erreur = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " _
            & Me.GetType().ToString(), exp)
            erreur.ErrorNumber = CInt(enuExceptionNumber.AU4x4402_TestComplete_Error)
            Trace.TraceError("Error : " & erreur.ToString())
            FinTrace(Me.GetType().ToString, "TestComplete")
            Throw erreur
        End Try

        FinTrace(Me.GetType().ToString, "TestComplete")
        ' The base TestComplete runs only when every close and restore step returned OK.
        Return MyBase.TestComplete()

    End Function


#End Region

#Region "Members"

    ' Membres privés

    ''' <summary>Paramètres utilisateur</summary>
    Private pioUserParameters As Tools.UserParameters

#End Region

End Class
