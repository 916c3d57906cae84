' Runs one Excel exercise unit through the plugin framework's fixed phases: PreInit, Init,
' InitComplete, PreTest, Test and TestComplete. PreInit checks the application version and saves
' the user's parameters. Init copies the source workbook into the destination folder and opens the
' copy. InitComplete leaves the signatures pane hidden. PreTest runs an ordered chain of checks on
' that same copy, each returning early on a non-Ok state. Test scores the active workbook on
' whether one of its signatures carries the expected text, and TestComplete closes the unit's
' files when the common end tasks report None.
Imports System.IO
Imports Jalralor.Editions.Mediaplus.Client
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Common.GlobalResources
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools

Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel
Imports e2k7Component = Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel

''' -----------------------------------------------------------------------------
''' <class>AU4x4818</class> 
''' <description>Classe relative à l'unité devoir 4x4818.</description>
''' -----------------------------------------------------------------------------
Friend Class AU4x4818
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

#Region " Variables Privées"
    ''' <summary>
    ''' Holds the object returned by SaveParamUser during PreInit; no other method in this class
    ''' reads or writes it.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters ' Paramétres Utilisateurs
#End Region

#Region " Properties Publiques "
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property
#End Region

#Region " Properties Protegees "
    ''' -----------------------------------------------------------------------------
    ''' <property>Paths</property> 
    ''' <description>Renvoie les paths definissant, entre autres, le fichier source de l'unité</description>
    ''' -----------------------------------------------------------------------------
    Protected Property Paths() As e2k7Component.Component.Paths
        Get
            ' pioPaths is stored as the base type, so DirectCast narrows it to the Excel
            ' component's Paths and throws InvalidCastException if another Paths type was
            ' assigned; Nothing passes through as Nothing.
            Return DirectCast(pioPaths, e2k7Component.Component.Paths)
        End Get

        Set(ByVal Value As e2k7Component.Component.Paths)
            ' Stores into the shared base field, so any base-class code reading pioPaths sees the
            ' same object as this class.
            pioPaths = Value
        End Set
    End Property
#End Region

#Region " Méthodes Publiques "

#Region "Phase - PreInit"
    ''' -----------------------------------------------------------------------------
    ''' <function>PreInit()</function> 
    ''' <description>Code spécifique à l'unité. Sauvegarde des parametres utilisateurs
    ''' </description>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function PreInit() As Plugin.Base.AssignedUnit.ReadyState
        'Traces - Début
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")
        ' All phases share one error pattern: a WindowsApplicationException is rethrown unchanged,
        ' and any other exception is wrapped with this class name and a phase-specific error
        ' number. The closing trace is written on every exit path.
        Try
            '*** Verify Application Version ***
            'Retrieve component object version
            Dim oReturn As Plugin.Base.AssignedUnit.ReadyState = _
                My.Component.PreInit.IsValidApplication( _
                    Me.Resources)

            ' Version validation must pass before any other work, so a non-Ok state is handed back
            ' to the caller as is and the user's parameters are never saved.
            If oReturn.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Traces - Fin
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return oReturn
            End If

            '*** MultiTasks ***
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName)

            '*** Save User's Parameters ***
            pioUserParameters = My.Component.PreInit.SaveParamUser(Me.Resources, Me.Paths.SourceFilePath)
        Catch excWindowsApplicationException As WindowsApplicationException
            'Traces - Fin
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            ' A bare Throw keeps the original stack trace of an exception already in the
            ' framework's format, so it is not wrapped a second time.
            Throw
        Catch exc As Exception
            ' The original exception becomes the inner exception, so its details survive in the
            ' traced ToString output and for callers.
            Dim excWindowApplication As WindowsApplicationException = _
            New WindowsApplicationException( _
            "Une erreur est survenue durant la phase de pré - initialisation de la classe : " & _
            Me.GetType.ToString, exc)
            excWindowApplication.ErrorNumber = _
            CType(enuExceptionNumber.AU4x4818_PreInit_Error, Integer)
            Trace.TraceError("Error : " & excWindowApplication.ToString)
            'Traces - Fin
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw excWindowApplication
        End Try

        'Traces - Fin
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
        ' On success, the phase result comes from the base class rather than from the checks
        ' above.
        Return MyBase.PreInit()
    End Function
#End Region

#Region "Phase - Init"
    ''' <summary>Copie le fichier source dans le dossier destination. Ouvre le document destination.
    ''' </summary>
    Public Overrides Function Init() As Plugin.Base.AssignedUnit.ReadyState
        Dim oDirectoryInfos As FolderInfos
        Dim oFiles As FileInfos
        Dim oWorkbook As Workbook = Nothing

        'Traces - Début
        TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")
        Try
            'Construit la structure de donnéesDirectoryInfos
            oDirectoryInfos = New FolderInfos
            ' The source location is taken from SourceFilePath. The destination is the unit folder
            ' that Paths.Item resolves from the resources, which PreTest and TestComplete resolve
            ' again in the same way.
            oDirectoryInfos.SourceFolder = Paths.SourceFilePath
            oDirectoryInfos.DestinationFolder = Paths.Item(Me.Resources)

            ' Exactly one source/destination name pair is queued, so FileCopy handles a single
            ' workbook under its destination name.
            oFiles = New FileInfos( _
                   Me.Resources.GetStringValue("File_SourceName_1"), _
                   Me.Resources.GetStringValue("File_DestinationName_1"))
            ' The copy must finish before the Open call, because Excel opens the file in the
            ' destination folder. Its path is Path.Combine of that folder and
            ' File_DestinationName_1, normalised by GetFullPath; for example, folder C:\Ex and
            ' name a.xlsx give C:\Ex\a.xlsx.
            oDirectoryInfos.FileInfosList.Add(oFiles)

            'Copy the file in destination folder
            Plugin.Base.Component.FileSystem.FileCopy(oDirectoryInfos)

            '*** Opening the document in destination folder ***
            oWorkbook = My.Component.ApplicationManager.Application.Workbooks.Open( _
                    filename:=Path.GetFullPath(Path.Combine(oDirectoryInfos.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))))

            '*** Shows the active document as default ***
            oWorkbook.Activate()


            '*** Display test mode ***
            My.Component.ApplicationManager.Application.DisplayCommentIndicator = XlCommentDisplayMode.xlNoIndicator
            ' The window being maximised is ActiveWindow. This relies on the Activate call above
            ' having made the new workbook the active one.
            If Not oWorkbook Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = XlWindowState.xlMaximized

            End If

            '*** FinalTasks ***
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths.SourceFilePath, Path.GetFullPath(Path.Combine(Me.Paths.PersonalFolder, Me.Resources.JalralorExerciseFolder)))
        Catch excWindowsApplicationException As WindowsApplicationException
            'Traces - Fin
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw
        Catch exc As Exception
            Dim excWindowApplication As WindowsApplicationException = _
            New WindowsApplicationException( _
            "Une erreur est survenue durant la phase d'initialisation de la classe : " & _
            Me.GetType.ToString, _
                            exc)
            excWindowApplication.ErrorNumber = _
            CType(enuExceptionNumber.AU4x4818_Init_Error, Integer)
            Trace.TraceError("Error : " & excWindowApplication.ToString)
            'Traces - Fin
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw excWindowApplication
        Finally
            ' Libération de la mémoire occupée par les variables
            oWorkbook = Nothing
            ' Only the local references are dropped. The workbook is not closed and stays open in
            ' Excel for the user to work on.
            oFiles = Nothing
            oDirectoryInfos = Nothing
        End Try

        'Traces - Fin
        TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
        ' The base Init supplies the ready state returned after a successful copy and open.
        Return MyBase.Init()
    End Function
#End Region

#Region "Phase - InitComplete"
    ''' <summary>Masque le volet des signatures.
    ''' </summary>
    Public Overrides Function InitComplete() As Plugin.Base.AssignedUnit.ReadyState
        ' Holds whether the command bar named by Var_PaneSignature is currently visible.
        Dim bCommandBarEnable As Boolean
        'Traces - Début
        TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")
        Try
            ' Indexing CommandBars by a name that Excel does not know throws. That error lands in
            ' the generic catch and is wrapped with the InitComplete error number.
            bCommandBarEnable = _
            My.Component.ApplicationManager.Application.CommandBars(Me.Resources.GetStringValue("Var_PaneSignature")).Visible

            ' When the pane's command bar is visible, a single assignment hides the signatures
            ' pane of the active workbook.
            If bCommandBarEnable = True Then
                My.Component.ApplicationManager.Application.ActiveWorkbook.Signatures.ShowSignaturesPane = False

            Else
                ' Otherwise the pane is shown and then hidden straight away, so ShowSignaturesPane
                ' ends False in both branches.
                My.Component.ApplicationManager.Application.ActiveWorkbook.Signatures.ShowSignaturesPane = True

                My.Component.ApplicationManager.Application.ActiveWorkbook.Signatures.ShowSignaturesPane = False
            End If
        Catch excWindowsApplicationException As WindowsApplicationException
            'Traces - Fin
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw
        Catch exc As Exception
            Dim excWindowApplication As WindowsApplicationException = _
            New WindowsApplicationException( _
            "Une erreur est survenue durant la phase d'initialisation de la classe : " & _
            Me.GetType.ToString, _
                            exc)
            excWindowApplication.ErrorNumber = _
            CType(enuExceptionNumber.AU4x4818_InitComplete_Error, Integer)
            Trace.TraceError("Error : " & excWindowApplication.ToString)
            'Traces - Fin
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw excWindowApplication
        End Try

        'Traces - Fin
        TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
        ' Reached only when no exception occurred; the base class decides the final state.
        Return MyBase.InitComplete()
    End Function
#End Region

#Region "Phase - PreTest"
    ''' -----------------------------------------------------------------------------
    ''' <function>PreTest()</function> 
    ''' <description>
    '''     Exécute les contrôles préalables à la phase de Test.
    ''' </description>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function PreTest() As Plugin.Base.AssignedUnit.ReadyState
        ' Each check below returns a ReadyState, and the first one that is not Ok ends PreTest
        ' with that state. This makes the order of the checks the order in which problems are
        ' reported.
        Dim oReturn As Plugin.Base.AssignedUnit.ReadyState
        ' Starts as Nothing. It is passed to GetWorkBook, and every later check that needs the
        ' workbook receives this same variable.
        Dim oWorkbook As Workbook = Nothing
        'Traces - Début
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")
        Try
            ' The common pre-test tasks run first; a failure here skips Excel activation and all
            ' document checks.
            oReturn = My.Component.PreTest.CommonTasks(Me.Resources)
            If oReturn.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Traces - Fin
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReturn
            End If
            'Active l'application EXCEL
            My.Component.ApplicationManager.Activate()

            'Retrieve if the user open in EditMode
            oReturn = My.Component.PreTest.IsInEditMode(Me.Resources)
            ' Excel is activated before this check, so the edit-mode test runs against the
            ' application that is now in front.
            If oReturn.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Traces - Fin
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReturn
            End If

            ' Renvoie le document source de l'unité via son chemin
            oReturn = My.Component.PreTest.GetWorkBook(Me.Resources, oWorkbook, Path.GetFullPath(Path.Combine(Paths.Item(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
            If oReturn.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Traces - Fin
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReturn
            End If

            ' Vérifie si le document est masque
            oReturn = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))
            ' Hidden-workbook detection works from the destination file name alone, not from the
            ' workbook object.
            If oReturn.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Traces - Fin
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReturn
            End If

            ' Vérifie si le document source est bien actif
            oReturn = My.Component.PreTest.IsWorkBookActive(Me.Resources, oWorkbook)
            ' Confirms that the workbook found by path is also Excel's active workbook. Test
            ' relies on this, since it reads ActiveWorkbook directly.
            If oReturn.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Traces - Fin
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReturn
            End If

            ' Vérifie le nombre de feuilles présentes dans le document
            oReturn = My.Component.PreTest.IsSheetNumberOK(Me.Resources, oWorkbook)
            ' The sheet count is checked before sheet names, so a wrong number of sheets is
            ' reported ahead of any naming issue.
            If oReturn.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Traces - Fin
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReturn
            End If

            ' Vérifie le nom des feuilles présentes dans le document
            oReturn = My.Component.PreTest.IsSheetsNameOK(Me.Resources, oWorkbook, 0)
            ' The sheet-name check receives 0 as its third argument; its meaning is defined by
            ' IsSheetsNameOK.
            If oReturn.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Traces - Fin
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReturn
            End If

            'Vérifie le commentaire de la cellule L13 de la feuille 1
            oReturn = My.Component.PreTest.IsCommentOK(Me.Resources, oWorkbook, 1, "L13")
            ' The comment on cell L13 of sheet 1 is checked first, and a failure here stops the
            ' chain before sheet 2 is checked.
            If oReturn.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Traces - Fin
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReturn
            End If

            'Vérifie le commentaire de la cellule J16 de la feuille 2
            oReturn = My.Component.PreTest.IsCommentOK(Me.Resources, oWorkbook, 2, "J16")
            ' The comment on cell J16 of sheet 2 is the last check; passing it lets control fall
            ' through to the base PreTest.
            If oReturn.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Traces - Fin
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReturn
            End If

        Catch excWindowsApplicationException As WindowsApplicationException
            'Traces - Fin
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw
        Catch exc As Exception
            Dim excWindowApplication As WindowsApplicationException = _
            New WindowsApplicationException( _
            "Une erreur est survenue durant la phase de pré-test de la classe : " & _
            Me.GetType.ToString, _
                            exc)
            excWindowApplication.ErrorNumber = _
            CType(enuExceptionNumber.AU4x4818_PreTest_Error, Integer)
            Trace.TraceError("Error : " & excWindowApplication.ToString)
            'Traces - Fin
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            ' The Finally block only clears the local reference; the workbook itself stays open.
            Throw excWindowApplication
        Finally
            ' Libération de la mémoire occupée par les variables
            oWorkbook = Nothing
        End Try
        'Traces - Fin
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        ' Reached only when every check above returned Ok.
        Return MyBase.PreTest()
    End Function
#End Region

#Region "Phase - Test"
    ''' -----------------------------------------------------------------------------
    ''' <function>Test()</function> 
    ''' <description>Vérifie la présence des signatures du fichier document 4x4818.
    ''' </description>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function Test(ByRef result As Plugin.Interfaces.AssignedUnit.Result) As Plugin.Base.AssignedUnit.ReadyState
        ' Test trusts PreTest to have confirmed that the active workbook is the unit's destination
        ' copy, and takes ActiveWorkbook without further lookup.
        Dim oWorkbook As Workbook = Nothing
        ' A fresh Result is created before the Try, so the caller's ByRef variable is replaced
        ' even if the signature check later throws.
        result = New Plugin.Interfaces.AssignedUnit.Result
        ' Runs outside the Try, so a COM failure here escapes unwrapped and without the closing
        ' trace.
        oWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook
        'Traces - Début
        TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")
        ' The outcome is carried only in result.Score and result.Message. The returned ReadyState
        ' is Ok on both the matching and the non-matching path.
        Try
            'Contrôle de la présence de la signature dans le document
            If Me.Signatures(oWorkbook) = True Then
                'Traces - Fin
                result.Score = 0
                ' A workbook whose signatures include Var_Signature scores 0 and gets the
                ' Html_Response_A message; the method returns at once with Ok.
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")
                Return New Plugin.Base.AssignedUnit.ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                ' No matching signature, including a workbook with no signatures at all, scores
                ' 100 with the well-done message.
                result.Score = 100
                result.Message = Me.Resources.HtmlWellDone
            End If

        Catch excWindowsApplicationException As WindowsApplicationException
            'Traces - Fin
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw
        Catch exc As Exception
            Dim excWindowApplication As WindowsApplicationException = _
            New WindowsApplicationException( _
            "Une erreur est survenue durant la phase du test de la classe : " & _
            Me.GetType.ToString, _
                            exc)
            excWindowApplication.ErrorNumber = _
            CType(enuExceptionNumber.AU4x4818_Test_Error, Integer)
            Trace.TraceError("Error : " & excWindowApplication.ToString)
            'Traces - Fin
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw excWindowApplication
        Finally
            'Libération de la mémoire occupée par les variables
            oWorkbook = Nothing
        End Try
        'Traces - Fin
        TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")
        ' Shared Ok return for the non-matching path, after its score and message are set.
        Return New Plugin.Base.AssignedUnit.ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function
#End Region

#Region "Phase - TestComplete"
    ''' -----------------------------------------------------------------------------
    ''' <function>TestComplete() As ReadyState</function> 
    ''' <description>
    '''      Exécute les tâches communes de fin de test et, si l'unité n'a pas démarré
    '''      correctement, ferme les fichiers des dossiers de l'unité.
    ''' </description>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function TestComplete() As Plugin.Base.AssignedUnit.ReadyState
        ' Holds the result of the common end-of-test tasks, which picks the branch below.
        Dim oReturn As Plugin.Base.AssignedUnit.ReadyState
        ' Used only when the common tasks report None and the unit's files must be closed.
        Dim oCloseReturn As Plugin.Base.AssignedUnit.ReadyState
        'Traces - Début
        TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")
        Try
            'Vérification d'un bon démarrage de l'unité
            oReturn = My.Component.TestComplete.CommonTasks(Me.Resources)
            ' Any non-Ok state means the unit did not finish normally. Only the None state
            ' triggers closing files in the destination and template folders; every other non-Ok
            ' state is returned directly.
            If oReturn.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Suppresion des fichiers du dossier 'Mes Documents\Jalralor Institut\Jalralor Exercices'
                If oReturn.ReadyState = Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    'Fermeture des documents des dossiers 'template' et destination
                    oCloseReturn = My.Component.TestComplete.CloseAllFilesInJalralorFolders( _
                                   Me.Paths.Item(Me.Resources), _
                                   Me.Paths.TemplateFolder(Me.Resources), _
                                   Me.Resources)
                    ' A failure to close files takes priority over the original state and is
                    ' returned in its place.
                    If oCloseReturn.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        'Traces - fin
                        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                        Return oCloseReturn
                    End If
                End If
                'Traces - fin
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                ' When the close succeeds, or was not needed, the caller still receives the
                ' original non-Ok state.
                Return oReturn
            Else
                'Vérifie si l'utilisateur est en mode édition
                oReturn = My.Component.PreTest.IsInEditMode(Me.Resources)
                ' When the common tasks succeed, the result of the edit-mode check becomes the
                ' result of TestComplete, whether or not it is Ok.
                If oReturn.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    'Traces - Fin
                    TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                End If
                ' Returned without calling the base TestComplete.
                Return oReturn
            End If
        Catch excWindowsApplicationException As WindowsApplicationException
            'Traces - Fin
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw
        Catch exc As Exception
            Dim excWindowApplication As WindowsApplicationException = _
            New WindowsApplicationException( _
            "Une erreur est survenue durant la phase du testcomplete de la classe : " & _
            Me.GetType.ToString, _
                            exc)
            excWindowApplication.ErrorNumber = _
            CType(enuExceptionNumber.AU4x4818_TestComplete_Error, Integer)
            Trace.TraceError("Error : " & excWindowApplication.ToString)
            'Traces - Fin
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw excWindowApplication
        End Try
    End Function
#End Region

#End Region

#Region "Méthodes Privés"
    ''' -----------------------------------------------------------------------------
    ''' <function>Signatures()</function> 
    ''' <description>
    '''     Vérifie si la signature est présente dans le document
    ''' </description>
    ''' <returns>Boolean</returns>
    ''' -----------------------------------------------------------------------------
    Private Function Signatures(ByVal oWorkbook As Workbook) As Boolean
        ' One-based index, matching the Office Signatures collection, whose Item runs from 1 to
        ' Count.
        Dim iSignatureCount As Integer

        'Traces - Début
        TraceHelp.DebutTrace(Me.GetType.ToString(), "Signatures")
        ' Reads every signature's Details.SignatureText and compares it with the Var_Signature
        ' resource using VB's = operator. Case sensitivity therefore follows the project's Option
        ' Compare setting.
        Try
            ' Si il y a une signature dans le document
            If oWorkbook.Signatures.Count <> 0 Then
                ' Pour chacune des signatures du document
                For iSignatureCount = 1 To oWorkbook.Signatures.Count

                    ' Vérifie si la signature correspond à la valeur de Var_Signature
                    If oWorkbook.Signatures.Item(iSignatureCount).Details.SignatureText = _
                    Me.Resources.GetStringValue("Var_Signature") Then
                        'Traces - Fin
                        TraceHelp.FinTrace(Me.GetType.ToString(), "Signatures", "True")
                        ' The first match ends the search; later signatures are never read. For
                        ' example, with three signatures where the second matches, only items 1
                        ' and 2 are checked.
                        Return True
                    End If
                Next

            End If

        Catch excWindowsApplicationException As WindowsApplicationException
            'Traces - Fin
            TraceHelp.FinTrace(Me.GetType.ToString(), "Signatures")
            Throw
        Catch exc As Exception
            ' Failures while reading signature details are wrapped here with the Signatures error
            ' number. As a result, Test rethrows them unchanged through its own
            ' WindowsApplicationException catch.
            Dim excWindowsApplication As WindowsApplicationException = _
            New WindowsApplicationException( _
            "Une erreur est survenue la vérification de la fonction Signatures du point : " & _
            Me.GetType.ToString, exc)
            excWindowsApplication.ErrorNumber = _
            CType(enuExceptionNumber.AU4x4818_Signatures_Error, Integer)
            Trace.TraceError("Error : " & excWindowsApplication.ToString)
            'Traces - Fin
            TraceHelp.FinTrace(Me.GetType.ToString(), "Signatures")
            Throw excWindowsApplication
        End Try
        'Traces - Fin
        TraceHelp.FinTrace(Me.GetType.ToString(), "Signatures", "False")
        ' Reached when the collection is empty or no signature text matched.
        Return False
    End Function
#End Region

#Region "Enumerations"
    ''' <summary>
    ''' One error number per phase plus one for Signatures, each placed on the wrapping exception's
    ''' ErrorNumber. The values are consecutive, from 2005740 for PreInit to 2005746 for Signatures.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU4x4818_PreInit_Error = 2005740
        AU4x4818_Init_Error = 2005741
        AU4x4818_InitComplete_Error = 2005742
        AU4x4818_PreTest_Error = 2005743
        AU4x4818_Test_Error = 2005744
        AU4x4818_TestComplete_Error = 2005745
        AU4x4818_Signatures_Error = 2005746
    End Enum
#End Region

End Class
