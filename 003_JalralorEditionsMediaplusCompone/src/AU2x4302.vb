' Runs one PowerPoint exercise as lifecycle phases that a host calls in turn: PreInit, Init,
' InitComplete, PreTest, Test and TestComplete. PreInit checks that the application is installed
' and that no dialog is open, empties the template folder and saves the user's application
' settings. Init copies the exercise file into the working folder and opens it, and InitComplete
' tags slide 1 and records the index of the triangle shape. Test compares that shape's size and
' position with expected values from the resources and scores the answer 0 or 100 with a message.
' TestComplete restores the saved settings and closes the files. The two fields declared here, the
' saved user parameters and the shape index, carry state from one phase to another.
#Region "imports"

Imports System.Globalization.RegionInfo

Imports System.IO.Path

Imports Jalralor.Editions.Common.Exceptions.WindowsApplicationException

Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools.TraceHelp
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools.Tag

Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager

#End Region

''' --------------------------------------------------
''' 
''' Project    : AU2x4302
''' Class      : AU2x4302
''' 
''' --------------------------------------------------
''' <summary>
''' Code of the application
''' </summary>
''' <remarks>
''' </remarks>
''' --------------------------------------------------
Friend Class AU2x4302
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

#Region " enums "

    ''' <summary>
    ''' Error numbers for wrapped exceptions, one for each phase in the order the phases run, and
    ''' the six values are consecutive. Only exceptions that are not already
    ''' WindowsApplicationException get one of these numbers, because those are rethrown unchanged.
    ''' </summary>
    Friend Enum enuExceptionNumber

        AU2x1302_PreInit_Error = 2031477
        AU2x1302_Init_Error = 2031478
        AU2x1302_InitComplete_Error = 2031479
        AU2x1302_PreTest_Error = 2031480
        AU2x1302_Test_Error = 2031481
        AU2x1302_TestComplete_Error = 2031482

    End Enum

#End Region

#Region " constants "

#End Region

#Region " properties "

#Region "Private"

    ''' <summary>
    ''' Only PreInit assigns this, from SaveParamApplication. Init passes it to
    ''' SaveParamPresentation and FinalTasks, and TestComplete hands it to RestoreParamPresentation
    ''' and RestoreParamApplication, so PreInit must run on this same instance before those phases.
    ''' </summary>
    Private pioUserParameters As AssignedUnits.Tools.UserParameters
#Region " nI "
    ''' <summary>
    ''' Index of the triangle-tagged shape on slide 1. InitComplete sets it and Test uses it to read
    ''' the shape's size and position. Test never refreshes it, so it relies on InitComplete having
    ''' run first on this instance.
    ''' </summary>
    Private nI As Integer
#End Region

#End Region

#End Region

#Region " events "

#End Region

#Region " methods "

#Region "Public"

#Region " New "

#End Region

#Region " Overrides "
    Public Overrides ReadOnly Property Guid() As System.Guid

        Get
            Return Nothing

        End Get

    End Property
#End Region

#End Region

#Region "Friend"
#End Region

#Region "Protected"
#Region "Paths"
    ''' --------------------------------------------------
    ''' <summary>
    ''' Get/Set Paths object that contains
    ''' All path.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' --------------------------------------------------
    Protected Property Paths() As Component.Paths
        Set(ByVal Value As Component.Paths)
            ' Stores the value unchanged. Nothing in this class assigns Paths, yet PreInit, Init,
            ' PreTest and TestComplete all read it.
            pioPaths = Value
        End Set
        Get
            ' Each read converts the stored value back to Component.Paths with CType.
            Return CType(pioPaths, Component.Paths)
        End Get
    End Property
#End Region

#End Region

#Region "Private"

#End Region

#End Region

#Region " Base Methods "

#Region "Public"

#Region " PreInit() "
    ''' --------------------------------------------------
    ''' <summary>
    ''' PreInit method
    ''' </summary>
    ''' <returns>ReadyState.Ok if PreInit is complete</returns>
    ''' <remarks>
    ''' </remarks>
    ''' --------------------------------------------------
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        'Debut de l'appel de la classe
        DebutTrace(Me.GetType().ToString(), "PreInit")
        Try
            Dim YodReadyStatePreInit As Client.Plugin.Base.AssignedUnit.ReadyState

            YodReadyStatePreInit = My.Component.PreInit.isApplicationInstalled(Resources)
            If YodReadyStatePreInit.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Quitte la fonction si l'application PowerPoint n'est pas installer
                FinTrace(Me.GetType().ToString(), "PreInit")
                Return YodReadyStatePreInit
            End If

            ' Runs only after the installation check has passed and before the dialog check, so
            ' the template folder is cleared even when PreInit then stops because a dialog is
            ' open.
            Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))

            YodReadyStatePreInit = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If YodReadyStatePreInit.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Quitte la fonction si une bote de dialogue est ouverte
                FinTrace(Me.GetType().ToString(), "PreInit")
                Return YodReadyStatePreInit
            End If

            ' Takes the process name from the resources as well as the resources themselves. No
            ' ready state is read from this call, so PreInit goes on to save the settings.
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            ' Saves the application settings into the field that TestComplete later restores. This
            ' is the last step, reached only when both earlier checks returned Ok.
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch WExcept As Common.Exceptions.WindowsApplicationException
            'Exception de type WindowsApplicationException
            FinTrace(Me.GetType().ToString(), "PreInit")
            ' Exceptions that are already WindowsApplicationException are rethrown with a plain
            ' Throw, which keeps their own error number and stack trace. Only the closing trace is
            ' added.
            Throw
        Catch Exc As Exception
            'Exception standard
            Dim WExcept As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), Exc)
            ' Any other exception raised inside the Try is wrapped with the PreInit error number
            ' and logged through Trace.TraceError before it is thrown, so the caller sees a
            ' WindowsApplicationException.
            WExcept.ErrorNumber = enuExceptionNumber.AU2x1302_PreInit_Error
            Trace.TraceError("Error : " & WExcept.ToString)
            FinTrace(Me.GetType().ToString(), "PreInit")
            Throw WExcept
        End Try
        'Fin de l'appel de la classe
        FinTrace(Me.GetType().ToString(), "PreInit")
        ' The base PreInit is reached only when every step above finished with Ok. Each
        ' early return hands back the non-Ok state instead.
        Return MyBase.PreInit()

    End Function
#End Region

#Region " Init() "
    ''' --------------------------------------------------
    ''' <summary>
    ''' Init method
    ''' </summary>
    ''' <returns>ReadyState.Ok if Init is complete</returns>
    ''' <remarks>
    ''' Copy of all necessary files
    ''' </remarks>
    ''' --------------------------------------------------
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim MyFolderInfosCopy As Client.Plugin.Base.Component.FolderInfos
        Dim MyFileInfos As Client.Plugin.Base.Component.FileInfos
        Dim YodFolderInfosDelete As Client.Plugin.Base.Component.FolderInfos
        Dim pptActivePresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        'Debut de l'appel de la classe
        DebutTrace(Me.GetType().ToString(), "Init")
        Try
            ' Describes a single copy from the source path into the working folder. The file entry
            ' pairs the File_SourceName_1 and File_DestinationName_1 resource names.
            MyFolderInfosCopy = New Client.Plugin.Base.Component.FolderInfos
            MyFolderInfosCopy.SourceFolder = Paths.SourceFilePath
            MyFolderInfosCopy.DestinationFolder = Paths(Resources)
            MyFileInfos = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            MyFolderInfosCopy.FileInfosList.Add(MyFileInfos)
            ' The copy must finish before the Open below, which opens the copied file by combining
            ' the destination folder with File_DestinationName_1. PreTest builds the same full
            ' path from Paths(Resources), so both must keep using the same resource name.
            Client.Plugin.Base.Component.FileSystem.FileCopy(MyFolderInfosCopy)

            'active l'application Powerpoint
            My.Component.ApplicationManager.Application.Activate()

            'ouvre la prsentation
            pptActivePresentation = My.Component.ApplicationManager.Application.Presentations.Open(GetFullPath(Combine(MyFolderInfosCopy.DestinationFolder, Resources.GetStringValue("File_DestinationName_1")))) 'FullPath

            'vrifie si la prsentation est ouverte
            If (pptActivePresentation IsNot Nothing) Then
                ' The window is maximised only if Open returned a presentation. The steps after
                ' this one run either way.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            ' Records the presentation settings into the user parameters saved by PreInit.
            ' TestComplete later restores them through RestoreParamPresentation.
            My.Component.Init.SaveParamPresentation(pioUserParameters)

            ' tous les comportements spciaux de la classe doivent tre intgrs ici.
            My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)

        Catch WExcept As Common.Exceptions.WindowsApplicationException
            'Exception de type WindowsApplicationException
            FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch Exc As Exception
            'Exception standard
            Dim WExcept As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), Exc)
            WExcept.ErrorNumber = enuExceptionNumber.AU2x1302_Init_Error
            Trace.TraceError("Error : " & WExcept.ToString)
            FinTrace(Me.GetType().ToString(), "Init")
            Throw WExcept
        Finally
            ' Clearing these locals only drops the references, including the one to the opened
            ' presentation. It does not close the presentation, which stays open for the later
            ' phases.
            MyFolderInfosCopy = Nothing
            MyFileInfos = Nothing
            YodFolderInfosDelete = Nothing
            pptActivePresentation = Nothing
        End Try

        'Fin de l'appel de la classe
        FinTrace(Me.GetType().ToString(), "Init")
        ' Returns whatever the base Init reports, once the copy, the open and the setup steps have
        ' all finished without an exception.
        Return MyBase.Init()

    End Function
#End Region

#Region " InitComplete() "
    ''' --------------------------------------------------
    ''' <summary>
    ''' InitComplete method.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' --------------------------------------------------
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim YodTag As New AssignedUnits.Tools.Tag
        Dim ChkShapeState As AssignedUnits.Tools.Tag.ShapeState
#Region "Debut"
        'Debut de l'appel de la classe
        AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")
#End Region

        Try
            ' When no presentation is open, nothing is tagged and nI keeps its previous value (0
            ' if it was never set). The method still goes on to the base InitComplete.
            If My.Component.ApplicationManager.Application.Presentations.Count > 0 Then

                'Active the presentation
                Dim pptActivePresentation As Microsoft.Office.Interop.PowerPoint.Presentation = My.Component.ApplicationManager.Application.ActivePresentation
                My.Component.InitComplete.CommonTasks(pptActivePresentation)
                ' Shows slide 1 in normal view before the shapes on that slide are tagged.
                My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 1, True)
                My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 1, False)

                ' Looks on slide 1 for the shape that carries the tag named by Var_TagTriangle.
                ' This call passes False as the last argument, whereas Test passes True.
                ChkShapeState = YodTag.CheckPresentationShape(My.Component.ApplicationManager.Application.ActivePresentation, _
                                                                   1, _
                                                                   Resources.GetStringValue("Var_TagTriangle"), _
                                                                   False)
                ' Kept in the field so that Test reads the same shape by index.
                nI = ChkShapeState.ShapeIndex

                ' Selects the triangle and then runs the ribbon FileSave command, which saves the
                ' active presentation with its new tags.
                My.Component.ApplicationManager.Application.ActivePresentation.Slides.Item(1).Shapes.Item(nI).Select()
                My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")
            End If

        Catch WExcept As Common.Exceptions.WindowsApplicationException
            'Exception de type WindowsApplicationException
            FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch Exc As Exception
            'Exception standard
            Dim WExcept As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), Exc)
            ' Uses the InitComplete error number. The message text is the same as Init's, so only
            ' the number tells the two phases apart.
            WExcept.ErrorNumber = enuExceptionNumber.AU2x1302_InitComplete_Error
            Trace.TraceError("Error : " & WExcept.ToString)
            FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw WExcept
        Finally
            YodTag = Nothing
            ChkShapeState = Nothing
        End Try

#Region "Fin (Code standard )"
        'Fin de l'appel de la classe
        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()
#End Region

    End Function
#End Region

#Region " PreTest() "
    ''' --------------------------------------------------
    ''' <summary>
    ''' PreTest method 
    ''' </summary>
    ''' <returns>ReadyState.Ok if PreTest is complete</returns>
    ''' <remarks>
    ''' </remarks>
    ''' --------------------------------------------------
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        ' Starts as Nothing and is handed to GetPresentation. The same variable then goes to
        ' IsPresentationActive, TagOk and SlidesOk.
        Dim YodPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
#Region "Debut (Code standard)"
        'Debut de l'appel de la fonction
        DebutTrace(Me.GetType().ToString(), "PreTest")
#End Region
        Try
            ' The common tasks run first, and each later check is skipped as soon as one
            ' reports anything but Ok.
            Dim YodReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Resources)
            If YodReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Quitte la fonction si une bote de dialogue est ouverte
                FinTrace(Me.GetType().ToString(), "PreTest")
                Return YodReadyState
            End If

            ' Brings the application forward before the presentation is looked up by its full
            ' path.
            My.Component.ApplicationManager.Activate()

            ' The path is built the same way as the one Init opened: the working folder from
            ' Paths(Resources) combined with File_DestinationName_1.
            YodReadyState = My.Component.PreTest.GetPresentation(Resources, _
                                                              YodPresentation, _
                                                              GetFullPath(Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If YodReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType().ToString(), "PreTest")
                Return YodReadyState
            End If

            YodReadyState = My.Component.PreTest.IsPresentationActive(Resources, YodPresentation)
            If YodReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType().ToString(), "PreTest")
                Return YodReadyState
            End If

            YodReadyState = My.Component.PreTest.TagOk(Resources, YodPresentation)
            If YodReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType().ToString(), "PreTest")
                Return YodReadyState
            End If

            YodReadyState = My.Component.PreTest.SlidesOk(Resources, YodPresentation, 4)
            If YodReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType().ToString(), "PreTest")
                Return YodReadyState
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim MyNotifyException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            ' Exceptions other than WindowsApplicationException leave PreTest with the PreTest
            ' error number attached.
            MyNotifyException.ErrorNumber = enuExceptionNumber.AU2x1302_PreTest_Error
            Trace.TraceError("Error : " & MyNotifyException.ToString)
            FinTrace(Me.GetType().ToString(), "PreTest")
            Throw MyNotifyException
        Finally
            YodPresentation = Nothing
        End Try

#Region "Fin (Code standard )"
        'Fin de l'appel de la classe
        FinTrace(Me.GetType().ToString(), "PreTest")
        ' The base PreTest is reached only when all five checks above returned Ok.
        Return MyBase.PreTest()
#End Region

    End Function
#End Region

#Region " Test() "
    ''' --------------------------------------------------
    ''' <summary>
    ''' Test method. Verify that triangle (shape) is correct place
    ''' </summary>
    ''' <returns>ReadyState.Ok if Test is complete</returns>
    ''' <remarks>
    ''' </remarks>
    ''' --------------------------------------------------
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim ptpPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Dim MyActiveShapeState As AssignedUnits.Tools.Tag.ShapeState

#Region " Declare Variables "
        Dim dTriangleHeight As Double
        Dim dTriangleLeft As Double
        Dim dTriangleTop As Double
        Dim dTriangleWidth As Double
        Dim YodCommon As Tools.Common
        Dim YodTag As New AssignedUnits.Tools.Tag
#End Region

        YodCommon = New AssignedUnits.Tools.Common()
#Region "Debut (Code standard)"
        'Debut de l'appel de la fonction
        DebutTrace(Me.GetType().ToString(), "Test")
        ' A new Result is assigned to the ByRef argument before anything else. The caller's
        ' earlier object is therefore replaced even if the test later throws.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result()
#End Region

        ptpPresentation = My.Component.ApplicationManager.Application.ActivePresentation

        Try
            If CurrentRegion.IsMetric Then
                dTriangleHeight = Convert.ToDouble(YodCommon.convertDecimalSeparator(Resources.GetStringValue("Var_HeightTriangle")))
                dTriangleWidth = Convert.ToDouble(YodCommon.convertDecimalSeparator(Resources.GetStringValue("Var_WidthTriangle")))
                dTriangleLeft = Convert.ToDouble(YodCommon.convertDecimalSeparator(Resources.GetStringValue("Var_LeftTriangle")))
                dTriangleTop = Convert.ToDouble(YodCommon.convertDecimalSeparator(Resources.GetStringValue("Var_TopTriangle")))
            Else
                dTriangleHeight = Convert.ToDouble(YodCommon.convertDecimalSeparator(Resources.GetStringValue("Var_1HeightTriangle")))
                dTriangleWidth = Convert.ToDouble(YodCommon.convertDecimalSeparator(Resources.GetStringValue("Var_1WidthTriangle")))
                dTriangleLeft = Convert.ToDouble(YodCommon.convertDecimalSeparator(Resources.GetStringValue("Var_1LeftTriangle")))
                dTriangleTop = Convert.ToDouble(YodCommon.convertDecimalSeparator(Resources.GetStringValue("Var_1TopTriangle")))
            End If

            ' Passes True here, unlike InitComplete. The returned state feeds only the first two
            ' checks, while the size and position checks read the shape at nI.
            MyActiveShapeState = YodTag.CheckPresentationShape(My.Component.ApplicationManager.Application.ActivePresentation, _
                                                       1, _
                                                       Resources.GetStringValue("Var_TagTriangle"), _
                                                       True)

            ' The checks run in a fixed order and the first failure decides the message: no
            ' triangle (A), ShapeLevel above 0 (Z), size (B), left (C), then top (D). Every
            ' failure scores 0 and still returns Ok, so a wrong answer ends as a
            ' finished test rather than an error. The score is only ever 0 or 100.
            If MyActiveShapeState.LessShape Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                FinTrace(Me.GetType().ToString, "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            If MyActiveShapeState.ShapeLevel > 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_Z")
                FinTrace(Me.GetType().ToString, "Test", "Html_Response_Z")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Width and height are each rounded to three decimals and compared exactly with the
            ' expected values. Because Or does not short-circuit, both are read, and a mismatch in
            ' either gives response B. For example, a width of 72.0004 rounds to 72.0 and matches
            ' an expected 72, while 72.0006 rounds to 72.001 and fails.
            If Math.Round(CSng(ptpPresentation.Slides.Item(1).Shapes.Item(nI).Width), 3) <> dTriangleWidth Or _
                Math.Round(CSng(ptpPresentation.Slides.Item(1).Shapes.Item(nI).Height), 3) <> dTriangleHeight Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Left is checked only after the size has matched, with the same three-decimal
            ' rounding.
            If Math.Round(CSng(ptpPresentation.Slides.Item(1).Shapes.Item(nI).Left), 3) <> dTriangleLeft Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Top is the last check. Passing it as well leads to the full score.
            If Math.Round(CSng(ptpPresentation.Slides.Item(1).Shapes.Item(nI).Top), 3) <> dTriangleTop Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when the tagged shape exists, its ShapeLevel is 0, and its size, left
            ' and top all match.
            result.Score = 100
            result.Message = Resources.HtmlWellDone
        Catch ex As Common.Exceptions.WindowsApplicationException
            FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim MyNotifyException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            ' Failures such as no shape at index nI on slide 1, or an expected value that does not
            ' parse, end here with the Test error number.
            MyNotifyException.ErrorNumber = enuExceptionNumber.AU2x1302_Test_Error
            Trace.TraceError("Error : " & MyNotifyException.ToString)
            FinTrace(Me.GetType.ToString(), "Test")
            Throw MyNotifyException
        Finally
            ptpPresentation = Nothing
            YodTag = Nothing
            YodCommon = Nothing
            MyActiveShapeState = Nothing
        End Try

#Region "Fin (Code standard )"
        'Fin de l'appel de la classe
        FinTrace(Me.GetType().ToString, "Test", "Ok")
        'Inhibe la mthode parent
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
#End Region

    End Function
#End Region

#Region " TestComplete() "
    ''' --------------------------------------------------
    ''' <summary>
    ''' TestComplete method
    ''' </summary>
    ''' <returns>ReadyState.Ok if TestComplete is complete</returns>
    ''' <remarks>
    ''' </remarks>
    ''' --------------------------------------------------
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        'Debut de l'appel de la classe
        DebutTrace(Me.GetType().ToString(), "TestComplete")
        Try
            ' Any state other than Ok from CommonTasks ends TestComplete early, and the restore
            ' and close steps below are skipped.
            Dim MyReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)

            ' When the common tasks finish with a None state, every file in the
            ' working and template folders is closed first. If that close does not complete,
            ' its own state is returned; otherwise the original state is.
            If MyReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If MyReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    'Ferme tous les fichiers dans les rpertoires de travail
                    Dim YodReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), _
                                                                               Paths.FullTemplatePath(Resources), _
                                                                               Resources)

                    'Test si tous les fichiers sont ferms
                    If YodReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        'Quitte la fonction si tous les fichiers ne sont pas ferms
                        FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return YodReadyState
                    End If
                End If

                'Quitte la fonction si aucun fichier n'est ouvert
                FinTrace(Me.GetType().ToString(), "TestComplete")
                Return MyReadyState
            End If

            ' Presentation settings are restored before the working file is closed, and
            ' application settings only after the other files are closed. Both use the parameters
            ' saved during PreInit and Init.
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

            ' No ready state is read from this call, so the phase goes on to CloseOtherFiles
            ' whatever it does.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' Stops here when the other files could not be closed, before the application settings
            ' are restored.
            MyReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If MyReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Quitte la fonction si une boite de dialogue est ouverte
                FinTrace(Me.GetType().ToString(), "TestComplete")
                Return MyReadyState
            End If

            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            ' Uses the same folder pair as the None branch above: the working folder, and the
            ' template path that PreInit emptied.
            MyReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), _
                                                                            Paths.FullTemplatePath(Resources), _
                                                                            Resources)
            If MyReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Quitte la fonction si une bote de dialogue est ouverte
                FinTrace(Me.GetType().ToString(), "TestComplete")
                Return MyReadyState
            End If

            ' Runs only after every checked close step has returned Ok, just before the base
            ' TestComplete.
            My.Component.TestComplete.QuitAppForHiddenPresentation()

        Catch WExcept As Common.Exceptions.WindowsApplicationException
            'Exception de type WindowsApplicationException
            FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch Exc As Exception
            'Exception standard
            Dim WExcept As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), Exc)
            WExcept.ErrorNumber = enuExceptionNumber.AU2x1302_TestComplete_Error
            Trace.TraceError("Error : " & WExcept.ToString)
            FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw WExcept
        End Try

        FinTrace(Me.GetType().ToString(), "TestComplete")
        Return MyBase.TestComplete()

    End Function
#End Region

#End Region

#Region "Friend"

#End Region

#Region "Protected"

#End Region

#Region "Private"

#End Region

#End Region

End Class
