' Runs one graded PowerPoint exercise through the base manager's lifecycle: PreInit, Init,
' InitComplete, PreTest, Test and TestComplete. PreInit checks the application and stores the
' user's application settings in pioUserParameters. Init copies the exercise file into the working
' folder, opens it and adds presentation settings to that same object. TestComplete later restores
' both from it, so PreInit has to run before Init and TestComplete. Test scores slide 2 by its
' single table and that table's style. Every phase wraps unexpected errors in a
' WindowsApplicationException numbered from enuExceptionNumber and rethrows a
' WindowsApplicationException unchanged.
Option Explicit On
Option Strict On

Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Common.Exceptions
Imports PpInterop = Microsoft.Office.Interop.PowerPoint
Imports Core = Microsoft.Office.Core
Imports ShapesCommon = Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools.Shape

''' <summary>
''' Every override except Test ends by returning the matching base method's result, and only when
''' its own checks all returned Ok. Test builds its own Ok ReadyState instead.
''' </summary>
Friend Class AU2x4409
    Inherits AssignedUnit.Manager

#Region "Constructeur"

    Public Sub New()
        MyBase.New()
    End Sub

#End Region

#Region "Enumeration"

    ''' <summary>
    ''' Numbers run consecutively from 2031820, one per phase in lifecycle order: PreInit is 2031820
    ''' and TestComplete is 2031825. Inserting a member anywhere but the end shifts every later
    ''' number.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x4409_PreInit_Error = 2031820
        AU2x4409_Init_Error = AU2x4409_PreInit_Error + 1
        AU2x4409_InitComplete_Error = AU2x4409_Init_Error + 1
        AU2x4409_PreTest_Error = AU2x4409_InitComplete_Error + 1
        AU2x4409_Test_Error = AU2x4409_PreTest_Error + 1
        AU2x4409_TestComplete_Error = AU2x4409_Test_Error + 1
    End Enum

#End Region

#Region "Attributs"


    ''' <summary>
    ''' Filled by SaveParamApplication in PreInit and passed to SaveParamPresentation in Init.
    ''' TestComplete reads it for both restore steps. If PreInit stopped before the save, it is
    ''' still Nothing when those later phases use it.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

#End Region

#Region "Proprietés"


    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

#Region "propriétés d'OverrideProperty"

    ''' <summary>
    ''' Views the inherited pioPaths field as Component.Paths through CType. The setter writes that
    ''' same field, so the base class and this class share one value.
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

#End Region

#Region " Init Functions "

    ''' <summary>
    ''' The first failing check's ReadyState becomes the result and the base PreInit is skipped. The
    ''' template folder is emptied only after the installation check passes and before the dialog
    ''' check runs.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            ' Vérification que l'applicaiton est installée
            PreInit = My.Component.PreInit.isApplicationInstalled(Resources)

            If PreInit.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Exit Function
            End If

            ' Vider les répertoires
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Me.Paths.FullTemplatePath(Resources))

            ' Vérification qu'aucune boite de dialogue n'est ouverte
            PreInit = My.Component.PreInit.IsDialogBoxClosed(Resources)

            ' When a dialog box is reported, CommonTasks and the settings save are skipped, so
            ' pioUserParameters keeps whatever it held before.
            If PreInit.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Exit Function
            End If

            ' Endormir les autres AU et déclarer le nom de l'AU au Watchdog pour le suivi des applications
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            ' Sauvegarde des paramétres utilisateurs de l'applicaiton PowerPoint
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch ex As WindowsApplicationException
            ' A WindowsApplicationException thrown by a helper passes through with its own error
            ' number; only the trace is closed here.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch pioEx As Exception
            ' Any other exception is wrapped with this phase's number and logged through
            ' Trace.TraceError before being thrown, so callers only ever see
            ' WindowsApplicationException from this method.
            Dim pioEnvoyeEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, pioEx)
            pioEnvoyeEx.ErrorNumber = CInt(AU2x4409.enuExceptionNumber.AU2x4409_PreInit_Error)

            System.Diagnostics.Trace.TraceError("Error : " & pioEnvoyeEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw pioEnvoyeEx

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only after both checks returned Ok and the application settings were saved.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Copies one file pair, named by the File_SourceName_1 and File_DestinationName_1 resources,
    ''' from SourceFilePath into Paths(Resources), then opens the copy, not the source.
    ''' </summary>
    Public Overrides Function Init() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim pioFolderInfos As FolderInfos
        Dim pioFileInfos As FileInfos

        Dim pioFolderInfosJalralor As FolderInfos

        Dim pioPresentation As PpInterop.Presentation = Nothing

        Try

            ' copie des fichiers sources du fichier de test
            pioFolderInfos = New FolderInfos
            pioFolderInfos.SourceFolder = Paths.SourceFilePath
            pioFolderInfos.DestinationFolder = Paths(Resources)

            pioFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), _
                                         Resources.GetStringValue("File_DestinationName_1"))
            pioFolderInfos.FileInfosList.Add(pioFileInfos)


            ' The copy must finish before Open below, which loads the file from DestinationFolder
            ' read-write and with a window, per its three MsoTriState arguments.
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(pioFolderInfos)

            ' Active la fenêtre
            My.Component.ApplicationManager.Application.Activate()

            ' Ouverture du fichier de test
            pioPresentation = My.Component.ApplicationManager.Application.Presentations.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(pioFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), Core.MsoTriState.msoFalse, Core.MsoTriState.msoFalse, Core.MsoTriState.msoTrue)

            ' Selectionne la fenetre
            If pioPresentation IsNot Nothing Then
                ' The window state is changed only when Open returned a presentation; otherwise
                ' the settings save and final tasks still run.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = PpInterop.PpWindowState.ppWindowMaximized
            End If

            ' Sauvegarde des paramétres de la présentation
            My.Component.Init.SaveParamPresentation(pioUserParameters)

            ' Taches terminales
            My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)

        Catch pioEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch pioEx As Exception
            Dim pioEnvoyeEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, pioEx)
            pioEnvoyeEx.ErrorNumber = CInt(enuExceptionNumber.AU2x4409_Init_Error)

            System.Diagnostics.Trace.TraceError("Error : " & pioEnvoyeEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw pioEnvoyeEx

        Finally
            ' Runs on success and failure alike and clears only local references; no COM object is
            ' explicitly released here.
            pioFolderInfos = Nothing
            pioFileInfos = Nothing
            pioFolderInfosJalralor = Nothing
            pioPresentation = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' With no presentation open, the method goes straight to the base call. Otherwise it works on
    ''' slide 2 in normal view, tags its shapes and saves through the FileSave command, so the
    ''' working copy on disk includes the changes made here.
    ''' </summary>
    Public Overrides Function InitComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Dim pioEnvoyeEx As WindowsApplicationException


        Try

            ' Guards the ActivePresentation reads below, which are only attempted when at least
            ' one presentation is open.
            If My.Component.ApplicationManager.Application.Presentations.Count > 0 Then
                My.Component.InitComplete.CommonTasks(My.Component.ApplicationManager.Application.ActivePresentation)
                My.Component.InitComplete.ActiveSlide(PpInterop.PpViewType.ppViewNormal, 2, True)
                My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 2, False)
                My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")
            End If

        Catch pioEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch pioEx As Exception
            pioEnvoyeEx = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, pioEx)
            pioEnvoyeEx.ErrorNumber = CInt(enuExceptionNumber.AU2x4409_InitComplete_Error)

            System.Diagnostics.Trace.TraceError("Error : " & pioEnvoyeEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw pioEnvoyeEx

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function

#End Region

#Region " Test Functions "

    ''' <summary>
    ''' Runs an ordered chain of checks. The first non-Ok ReadyState is returned as the result
    ''' without calling the base PreTest, so later checks never run against a presentation that
    ''' failed an earlier one.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState
        Dim pioPresentation As PpInterop.Presentation = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try

            ' Endormir les autres AU
            PreTest = My.Component.PreTest.CommonTasks(Resources)

            If PreTest.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Exit Function
            End If

            ' l'application est ramenée au premier plan
            My.Component.ApplicationManager.Activate()

            ' Si le fichier est fermé l'ouvrir
            PreTest = My.Component.PreTest.GetPresentation(Resources, pioPresentation, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))

            ' The path passed to GetPresentation is the same destination file Init opened, rebuilt
            ' from Paths(Resources) and File_DestinationName_1.
            If PreTest.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Exit Function
            End If

            ' Vérification que la présentation est active
            PreTest = My.Component.PreTest.IsPresentationActive(Resources, pioPresentation)
            If PreTest.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Exit Function
            End If

            ' Vérification de la présence d'un tag sur la présentation active
            PreTest = My.Component.PreTest.TagOk(Resources, pioPresentation)
            If PreTest.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Exit Function
            End If

            ' Vérification du nombre de diapositives
            PreTest = My.Component.PreTest.SlidesOk(Resources, pioPresentation, 5)
            ' The value 5 is passed to SlidesOk as is, and a non-Ok answer stops PreTest here.
            If PreTest.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Exit Function
            End If

        Catch pioEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch pioEx As Exception
            Dim pioEnvoyeEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, pioEx)
            pioEnvoyeEx.ErrorNumber = CInt(AU2x4409.enuExceptionNumber.AU2x4409_PreTest_Error)

            System.Diagnostics.Trace.TraceError("Error : " & pioEnvoyeEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw pioEnvoyeEx

        Finally
            ' Only the local reference is dropped; Test reads ActivePresentation afresh rather
            ' than reusing it.
            pioPresentation = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest

    End Function

    ''' <summary>
    ''' A wrong answer still returns an Ok ReadyState: the grade travels in result.Score, either 0
    ''' or 100, and result.Message. Only exceptions signal a failed run.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState

        Dim pioPresentation As PpInterop.Presentation = Nothing
        Dim pioTag As New Tools.Tag
        Dim pioShapeState As New Tag.ShapeState
        Dim pioTabJalralor As PpInterop.Table = Nothing

        'Compteur des tableaux
        Dim inti As Integer = 0

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
        ' Read before the Try block, so an exception here is not wrapped with AU2x4409_Test_Error.
        pioPresentation = My.Component.ApplicationManager.Application.ActivePresentation

        Try


            Dim intComptage As Integer
            ' Interop shape collections are 1-based, hence the loop from 1 to Count. A slide 2
            ' holding a title, a text box and one table gives intNbZones 3 and inti 1.
            Dim intNbZones As Integer = pioPresentation.Slides(2).Shapes.Count

            'Comptage des tableaux de la diapositive 2
            For intComptage = 1 To intNbZones
                If pioPresentation.Slides(2).Shapes(intComptage).HasTable = Core.MsoTriState.msoTrue Then
                    inti = inti + 1
                End If
            Next intComptage

            'Controle de la présence d'un seul tableau sur la diapositive 2
            '-----------------------------------------
            If inti <> 1 Then
                ' Zero tables and two or more tables both give score 0 with Html_Response_A.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If


            ' Looks on slide 2 for the shape carrying the tag named by Var_TagName. A missing tag
            ' gets the same Html_Response_A as a wrong table count.
            pioShapeState = pioTag.CheckPresentationShape(pioPresentation, 2, Me.Resources.GetStringValue("Var_TagName"), True)

            If pioShapeState.ShapeFound = False Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' ShapeIndex indexes slide 2's Shapes, so the tagged shape is the one whose table
            ' style is judged.
            pioTabJalralor = pioPresentation.Slides(2).Shapes(pioShapeState.ShapeIndex).Table

            ' The style name must equal Var_StyleName exactly. A mismatch gives Html_Response_B,
            ' which separates a wrong style from a missing or duplicated table.
            If pioTabJalralor.Style.Name <> Resources.GetStringValue("Var_StyleName") Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If



            ' Full score is given only after the table count, tag and style checks have all
            ' passed.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch pioEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch pioEx As Exception
            Dim pioEnvoyeEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, pioEx)
            pioEnvoyeEx.ErrorNumber = CInt(enuExceptionNumber.AU2x4409_Test_Error)

            System.Diagnostics.Trace.TraceError("Error : " & pioEnvoyeEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw pioEnvoyeEx

        Finally
            ' Runs on every path, including the early returns for Html_Response_A and
            ' Html_Response_B.
            pioPresentation = Nothing
            pioTag = Nothing
            pioShapeState = Nothing
            pioTabJalralor = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)


    End Function

#End Region

#Region "TestComplete Functions"

    ''' <summary>
    ''' Order matters here. Presentation settings are restored before CloseWorkingFile, other files
    ''' are closed before application settings are restored, and the folder cleanup and quit come
    ''' last. Any non-Ok step ends the method with that result.
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            ' Endormir les autres AU et Fermer les fichiers ouverts dans les répertoires jalralor
            TestComplete = My.Component.TestComplete.CommonTasks(Resources)
            ' When CommonTasks returns None, the folder cleanup is attempted and its result
            ' returned if it is not Ok. Otherwise the original non-Ok result is kept: CommonTasks
            ' None followed by a successful cleanup still returns None.
            If TestComplete.ReadyState <> ReadyState.EnuReadyState.Ok Then

                ' La visibilité de la fenêtre pourrait avoir été modifiée
                If TestComplete.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim pioReadyState As ReadyState
                    pioReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Resources), Me.Paths.FullTemplatePath(Resources), Resources)
                    If pioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return pioReadyState
                    End If
                End If

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Exit Function
            End If

            ' Restauration des paramétres de la présentation
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)
            ' Presentation settings are put back from pioUserParameters before CloseWorkingFile is
            ' called with the index 1.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' Fermeture de tous les fichiers qui n'ont pas été fermés dans le répertoire de travail
            TestComplete = My.Component.TestComplete.CloseOtherFiles(Resources)
            If TestComplete.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Exit Function
            End If

            ' Restauration des paramétres de l'application
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            ' Fermeture des fichiers ouverts dans les répertoires de travail et de modèles
            TestComplete = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Resources), Me.Paths.FullTemplatePath(Resources), Resources)
            ' QuitAppForHiddenPresentation and the base call are reached only when this cleanup
            ' also reports Ok.
            If TestComplete.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Exit Function
            End If

            ' Si l'application a été autorisé à rester en arrière plan, il faut la fermer
            My.Component.TestComplete.QuitAppForHiddenPresentation()

        Catch pioEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch pioEx As Exception
            Dim pioEnvoyeEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, pioEx)
            pioEnvoyeEx.ErrorNumber = CInt(AU2x4409.enuExceptionNumber.AU2x4409_TestComplete_Error)

            System.Diagnostics.Trace.TraceError("Error : " & pioEnvoyeEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw pioEnvoyeEx

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Reached only after every close step returned Ok and QuitAppForHiddenPresentation ran.
        Return MyBase.TestComplete()

    End Function

#End Region

End Class
