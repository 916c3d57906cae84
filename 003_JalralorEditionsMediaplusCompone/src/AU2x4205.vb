' Grades one PowerPoint exercise through the phase methods it overrides. PreInit checks the
' application and saves user settings, and Init copies the exercise file into the working folder
' and opens it. InitComplete tags slide 3, its layout and the slide master, then saves; PreTest
' runs a chain of readiness checks on the working file; Test scores it; TestComplete restores
' settings and closes files. Two fields carry state between phases: the user parameters, filled in
' PreInit and read in Init and TestComplete, and the shape count recorded in InitComplete and
' compared in CheckLayout, so the phases must run in that order on one instance. Each phase wraps
' unexpected exceptions in a WindowsApplicationException with its own error number and rethrows
' ones already of that type unchanged.
Option Strict On
Option Explicit On

Imports System
Imports System.Diagnostics
Imports Jalralor.Editions.Common

Imports tool = Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component

Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools.Common
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces

Imports core = Microsoft.Office.Core
Imports pp = Microsoft.Office.Interop.PowerPoint
Imports pptComponent = Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.My.Component
Imports pptComponentPreInit = Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.My.Component.PreInit
Imports pptComponentPreTest = Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.My.Component.PreTest
Imports PptComponentTestComplete = Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.My.Component.TestComplete
Imports pptComponentInit = Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.My.Component.Init
Imports pptComponentInitComplete = Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.My.Component.InitComplete

Imports pptComponentApp = Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.My.Component.ApplicationManager

Friend Class AU2x4205
    Inherits V1.AssignedUnit.Manager

    ''' <summary>
    ''' User settings captured by SaveParamApplication in PreInit. Init passes the same object to
    ''' SaveParamPresentation and FinalTasks, and TestComplete restores both presentation and
    ''' application settings from it, so it is still Nothing if PreInit has not completed first on
    ''' this instance.
    ''' </summary>
    Private pioUserParameters As tool.UserParameters

    ''' <summary>
    ''' Value returned by TagDesignSM in InitComplete and handed to CheckDesignSM in CheckLayout. It
    ''' stays 0 when InitComplete skipped its work because no presentation was open, and Test then
    ''' compares against 0.
    ''' </summary>
    Private iShapeCount As Int32

#Region " enuExceptionNumber "

    ''' <summary>
    ''' One error number per phase, set on the wrapping exception so a logged error tells which step
    ''' failed. Exceptions that are already WindowsApplicationException keep the number they carry.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x4205_PreInit_Error = 2031556
        AU2x4205_Init_Error = 2031557
        AU2x4205_InitComplete_Error = 2031558
        AU2x4205_PreTest_Error = 2031559
        AU2x4205_Test_Error = 2031560
        AU2x4205_TestComplete_Error = 2031561
        AU2x4205_CheckLayout_Error = 2031562

    End Enum

#End Region

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Typed wrapper over the base field pioPaths. The working folder is read through its default
    ''' member taking Resources, and the template folder through FullTemplatePath; both are used by
    ''' several phases.
    ''' </summary>
    Protected Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.Component.Paths
        Set(ByVal Value As Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.Component.Paths)
            pioPaths = Value
        End Set
        Get
            Return CType(pioPaths, Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.Component.Paths)
        End Get
    End Property

#Region "PreInit"
    'PreInit
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        ' Every phase opens a trace with DebutTrace and closes it with FinTrace on each exit path,
        ' including early returns and both catch branches, so the two always stay paired.
        tool.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            Dim oReadyState As AssignedUnit.ReadyState

            ' The checks run in a fixed order, and the first state that is not Ok is returned as
            ' is, skipping the remaining setup and the base PreInit.
            oReadyState = pptComponentPreInit.isApplicationInstalled(Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                tool.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If

            ' Runs after the application check has passed and before the dialog check, so the
            ' template folder is emptied even when the dialog check then reports a non-Ok state.
            FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))

            oReadyState = pptComponentPreInit.IsDialogBoxClosed(Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                tool.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If

            pptComponentPreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            ' Captured last, after every check has passed; an early return leaves
            ' pioUserParameters unset, and TestComplete later restores from whatever it holds.
            pioUserParameters = pptComponentPreInit.SaveParamApplication(Resources)

        Catch ex As Common.Exceptions.WindowsApplicationException
            ' Exceptions already of the component's type pass through unchanged, so the error
            ' number set where they were raised survives; all others are wrapped below with this
            ' phase's number.
            tool.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim newEx As Common.Exceptions.WindowsApplicationException
            newEx = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU2x4205_PreInit_Error
            Trace.TraceError("Error : " & newEx.ToString)
            tool.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw newEx

        End Try

        tool.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' The base result is returned only when every step completed without an early return.
        Return MyBase.PreInit()

    End Function
#End Region

#Region "Init"

    'Init
    Public Overrides Function Init() As AssignedUnit.ReadyState

        Dim oFileInfos As FileInfos
        Dim oFolderInfos As FolderInfos
        Dim oCustomFolderInfos As FolderInfos
        Dim oPresentation As pp.Presentation = Nothing

        tool.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try

            ' Describes a single copy from the source folder to the working folder. The
            ' destination file name is reused below to open the copy and again in PreTest, so
            ' every use must read the same resource key.
            oFolderInfos = New FolderInfos
            oFolderInfos.SourceFolder = Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Paths(Resources)

            oFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))

            oFolderInfos.FileInfosList.Add(oFileInfos)

            FileSystem.FileCopy(oFolderInfos)

            pptComponentApp.Application.Activate()

            ' Opens the copy by its full path with ReadOnly and Untitled false and WithWindow
            ' true, so the presentation is editable, keeps its file name and gets a window.
            oPresentation = pptComponentApp.Application.Presentations.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(oFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoTrue)
            ' The window is maximized only when Open returned a presentation.
            If Not (oPresentation Is Nothing) Then
                pptComponentApp.Application.ActiveWindow.WindowState = pp.PpWindowState.ppWindowMaximized
            End If

            ' Presentation settings are saved once the file is open, into the same object PreInit
            ' filled.
            pptComponentInit.SaveParamPresentation(pioUserParameters)

            pptComponentInit.FinalTasks(Resources, Paths, pioUserParameters)

        Catch ex As Common.Exceptions.WindowsApplicationException
            tool.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim newEx As Common.Exceptions.WindowsApplicationException
            newEx = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU2x4205_Init_Error
            Trace.TraceError("Error : " & newEx.ToString)
            tool.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw newEx
        Finally
            ' Only the local references are dropped; the presentation itself stays open for the
            ' later phases.
            oFolderInfos = Nothing
            oFileInfos = Nothing
            oCustomFolderInfos = Nothing
            oPresentation = Nothing
        End Try

        tool.TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()

    End Function
#End Region

#Region "InitComplete"

    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        Dim oCommon As Tools.Common
        Dim oPresentation As pp.Presentation = Nothing
        Dim oTag As New tool.Tag
        Dim ocustomLayout As pp.CustomLayout


        oCommon = New Tools.Common

        tool.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")


        Try

            ' With no presentation open, the whole tagging step is skipped without error,
            ' iShapeCount keeps its previous value, and the base InitComplete still runs.
            If pptComponentApp.Application.Presentations.Count > 0 Then
                ' Uses the active presentation rather than a reference from Init, because Init
                ' drops its reference in Finally.
                oPresentation = pptComponentApp.Application.ActivePresentation

                pptComponentInitComplete.CommonTasks(oPresentation)
                ' Slide 3 is shown in normal view and its shapes are tagged. Test, CheckLayout and
                ' the layout lookup below all work on this same slide index 3, so these indices
                ' must stay equal.
                pptComponentInitComplete.ActiveSlide(pp.PpViewType.ppViewNormal, 3, True)
                pptComponentInitComplete.TagShapes(oPresentation, 3, False)


                ' The count returned here is the reference value CheckDesignSM compares against
                ' during Test.
                iShapeCount = oTag.TagDesignSM(oPresentation, 0)

                ' The master layout is found by the name of slide 3's layout, and CheckLayout
                ' repeats this lookup so that it finds the layout tagged here.
                ocustomLayout = oCommon.GetMasterCustomLayout(oPresentation.Slides(3).CustomLayout.Name, oPresentation)
                oTag.TagSlideMasterLayout(ocustomLayout)

                ' Saves through the ribbon's FileSave command so the tags written above are stored
                ' in the working file.
                pptComponentApp.Application.CommandBars.ExecuteMso("FileSave")

            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            tool.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim newEx As Common.Exceptions.WindowsApplicationException
            newEx = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU2x4205_InitComplete_Error
            Trace.TraceError("Error : " & newEx.ToString)
            tool.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw newEx
        Finally
            oPresentation = Nothing
            oTag = Nothing
            oCommon = Nothing
        End Try

        tool.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()

    End Function
#End Region

#Region "PreTest"
    ' PreTest 
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        Dim oPresentation As pp.Presentation = Nothing

        tool.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            Dim oReadyState As AssignedUnit.ReadyState

            ' Each check returns its non-Ok state at once, so later checks can assume the earlier
            ' ones passed. GetPresentation is given oPresentation, which the following checks
            ' receive.
            oReadyState = pptComponentPreTest.CommonTasks(Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                tool.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            pptComponentApp.Activate()

            ' The path is built as in Init, from the working folder and the File_DestinationName_1
            ' resource, so the two must stay in step.
            oReadyState = pptComponentPreTest.GetPresentation(Resources, oPresentation, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                tool.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            oReadyState = pptComponentPreTest.IsPresentationActive(Resources, oPresentation)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                tool.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            oReadyState = pptComponentPreTest.TagOk(Resources, oPresentation)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                tool.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            oReadyState = pptComponentPreTest.SlidesOk(Resources, oPresentation, 5)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                tool.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            tool.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim newEx As Common.Exceptions.WindowsApplicationException
            newEx = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU2x4205_PreTest_Error
            Trace.TraceError("Error : " & newEx.ToString)
            tool.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw newEx
        Finally
            oPresentation = Nothing
        End Try

        tool.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        ' The base PreTest runs only when all five checks returned Ok.
        Return MyBase.PreTest()

    End Function

#End Region

#Region "Test"

    'Test
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState

        Dim paragraphFormatBullet As Int32
        Dim oCommon As New Tools.Common
        Dim oCustomLayout As pp.CustomLayout = Nothing
        Dim oPresentation As pp.Presentation = Nothing

        Dim oTag As New Tools.Tag
        Dim oShape As New Tools.Tag.ShapeState

        Dim otext As pp.TextFrame = Nothing

        tool.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        ' Résultat
        result = New AssignedUnit.Result

        ' The presentation is read from the application again, since PreTest releases its local
        ' reference in Finally.
        oPresentation = pptComponentApp.Application.ActivePresentation

        Try

            ' Looks for shapes on slide 3 using the JALRALOR2 key. The returned state tells
            ' whether shapes are missing and gives ShapeIndex, the content shape used by the
            ' paragraph checks below.
            oShape = oTag.CheckPresentationShape(oPresentation, 3, "JALRALOR2", False)

            ' Si le nombre de shape est inférieur à la normale...
            If oShape.LessShape = True Then
                ' A failed check is a graded outcome, not an error: the score is 0, the message
                ' names the check, and the ready state returned is still Ok.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                tool.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Appel de la fonction "CheckLayout"
            If CheckLayout(oPresentation, oTag, oCommon, oCustomLayout) = False Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_G")
                tool.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_G")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' On teste si le premier niveau est aligné à gauche
            For paragraphFormatBullet = 1 To oCustomLayout.Shapes.Item(2).TextFrame.TextRange.Paragraphs(-1, -1).Count
                ' Reaching this loop means CheckLayout returned True, so oCustomLayout is set and
                ' both its second shape and the master body style hold exactly 5 paragraphs. The
                ' loop bound is therefore 5, and indexes 1 to 5 exist in both. Or does not
                ' short-circuit, so both alignments are read on each pass, and any level that is
                ' not left-aligned in either yields response H.
                If (oCustomLayout.Shapes.Item(2).TextFrame.TextRange.Paragraphs(paragraphFormatBullet, -1).ParagraphFormat.Alignment <> Microsoft.Office.Interop.PowerPoint.PpParagraphAlignment.ppAlignLeft) Or (oPresentation.SlideMaster.TextStyles(Microsoft.Office.Interop.PowerPoint.PpTextStyleType.ppBodyStyle).TextFrame.TextRange.Paragraphs(paragraphFormatBullet, -1).ParagraphFormat.Alignment <> Microsoft.Office.Interop.PowerPoint.PpParagraphAlignment.ppAlignLeft) Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_H")
                    tool.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_H")
                    Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            Next

            ' The content shape is the one at ShapeIndex on slide 3, as found by
            ' CheckPresentationShape.
            otext = oPresentation.Slides(3).Shapes.Item(oShape.ShapeIndex).TextFrame

            ' On teste si le nombre de paragraphe de l'objet de contenu est bien égal à 9
            If oText.TextRange.Paragraphs.Count <> 9 Then
                ' Exactly 9 paragraphs are required, which also guarantees that indexes 8 and 9,
                ' read next, exist.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                tool.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Si le 8eme paragraphe de l'objet de contenu n'est pas aligné à droite
            If oText.TextRange.Paragraphs(8).ParagraphFormat.Alignment <> Microsoft.Office.Interop.PowerPoint.PpParagraphAlignment.ppAlignRight Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                tool.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Si le 9eme paragraphe de l'objet de contenu n'est pas aligné à droite
            If oText.TextRange.Paragraphs(9).ParagraphFormat.Alignment <> Microsoft.Office.Interop.PowerPoint.PpParagraphAlignment.ppAlignRight Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                tool.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Tant que les 7 premiers paragraphes de l'objet de contenu sont alignés à gauche
            paragraphFormatBullet = 1
            ' Worked example: with paragraphs 1 to 7 all left-aligned, the counter reaches 8 after
            ' the seventh and the loop exits before paragraph 8 is read. If paragraph 3 is
            ' centered, the loop stops with the counter at 3.
            While oText.TextRange.Paragraphs(paragraphFormatBullet).ParagraphFormat.Alignment = Microsoft.Office.Interop.PowerPoint.PpParagraphAlignment.ppAlignLeft
                paragraphFormatBullet = paragraphFormatBullet + 1
                If paragraphFormatBullet > 7 Then Exit While
            End While

            ' On vérifie si les 7 premiers paragraphes sont bien tous alignés à gauche
            If paragraphFormatBullet < 8 Then
                ' A counter below 8 means one of paragraphs 1 to 7 is not left-aligned, as with 3
                ' in the example above.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_E")
                tool.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Score 100 is set only after every check has passed, in order: shape count, layout,
            ' master alignment, paragraph count, paragraphs 8 and 9 right, and paragraphs 1 to 7
            ' left.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As Common.Exceptions.WindowsApplicationException
            tool.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim newEx As Common.Exceptions.WindowsApplicationException
            newEx = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU2x4205_Test_Error
            Trace.TraceError("Error : " & newEx.ToString)
            tool.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw newEx
        Finally
            ' Releases the local references only; the presentation stays open for TestComplete to
            ' close.
            oPresentation = Nothing
            oCustomLayout = Nothing
            oCommon = Nothing
            oTag = Nothing
            oShape = Nothing
            otext = Nothing
        End Try

        tool.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function
#End Region

#Region "TestComplete"

    'TestComplete
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        tool.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            Dim oReadyState As AssignedUnit.ReadyState

            oReadyState = PptComponentTestComplete.CommonTasks(Resources)

            ' Only a None state triggers closing every file in the folders. If that closing
            ' itself fails, its state is returned in place of the original one. Other non-Ok
            ' states are returned without cleanup.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim oCloseReadyState As AssignedUnit.ReadyState
                    oCloseReadyState = PptComponentTestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If oCloseReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        tool.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oCloseReadyState
                    End If
                End If
                tool.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            ' Presentation settings are restored from pioUserParameters while the working file is
            ' still open, before CloseWorkingFile closes it.
            PptComponentTestComplete.RestoreParamPresentation(pioUserParameters)

            PptComponentTestComplete.CloseWorkingFile(Resources, 1)

            ' A non-Ok state from CloseOtherFiles stops the sequence here, so application settings
            ' are then left unrestored.
            oReadyState = PptComponentTestComplete.CloseOtherFiles(Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                tool.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            ' Application settings are restored only after CloseOtherFiles has reported Ok.
            PptComponentTestComplete.RestoreParamApplication(pioUserParameters)

            ' Closes anything still open in the working folder and the template folder, the same
            ' two folders filled by Init and emptied by PreInit.
            oReadyState = PptComponentTestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                tool.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            ' Runs last, and only after every close above has reported Ok.
            PptComponentTestComplete.QuitAppForHiddenPresentation()

        Catch ex As Common.Exceptions.WindowsApplicationException
            tool.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim newEx As Common.Exceptions.WindowsApplicationException
            newEx = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU2x4205_TestComplete_Error
            Trace.TraceError("Error : " & newEx.ToString)
            tool.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw newEx
        End Try

        tool.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete()

    End Function

#End Region

#Region "Tools"
    ''' <summary>
    ''' Returns False at the first failed check. Through oCustomLayout it hands back the master
    ''' layout used by slide 3, set once the design check passes; Test reads it only after a True
    ''' result.
    ''' </summary>
    Private Function CheckLayout(ByVal oPresentation As pp.Presentation, ByVal oTag As Tools.Tag, ByVal oCommon As Tools.Common, ByRef oCustomLayout As pp.CustomLayout) As Boolean

        tool.TraceHelp.DebutTrace(Me.GetType.ToString, "CheckLayout")

        Try

            ' Compares against the iShapeCount recorded in InitComplete, with the same second
            ' argument 0 that was passed to TagDesignSM there.
            If oTag.CheckDesignSM(oPresentation, iShapeCount, 0).SlideMasterOK = False Then
                tool.TraceHelp.FinTrace(Me.GetType.ToString, "CheckLayout", "False")
                Return False
            End If

            ' Same lookup as in InitComplete, so the layout checked is the one tagged then,
            ' provided slide 3 still uses a layout of the same name.
            oCustomLayout = oCommon.GetMasterCustomLayout(oPresentation.Slides(3).CustomLayout.Name, oPresentation)

            If oTag.CheckPresentationSlideMasterLayout(oCustomLayout) = False Then
                tool.TraceHelp.FinTrace(Me.GetType.ToString, "CheckLayout", "False")
                Return False
            End If

            ' The layout's second shape and the master body text style must both hold exactly 5
            ' paragraphs. Test's alignment loop relies on this count to index the master styles
            ' without going out of range.
            If (oCustomLayout.Shapes(2).TextFrame.TextRange.Paragraphs(-1, -1).Count <> 5) Or (oPresentation.SlideMaster.TextStyles(Microsoft.Office.Interop.PowerPoint.PpTextStyleType.ppBodyStyle).TextFrame.TextRange.Paragraphs(-1, -1).Count <> 5) Then
                tool.TraceHelp.FinTrace(Me.GetType.ToString, "CheckLayout", "False")
                Return False
            End If

            tool.TraceHelp.FinTrace(Me.GetType.ToString, "CheckLayout", "True")
            Return True

        Catch ex As Common.Exceptions.WindowsApplicationException
            ' Exceptions from the Tools helpers that are already of this type keep their own
            ' number, and in Test they also pass through its first catch unchanged.
            tool.TraceHelp.FinTrace(Me.GetType.ToString, "CheckLayout")
            Throw
        Catch ex As Exception
            Dim newEx As Common.Exceptions.WindowsApplicationException
            newEx = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la fonction CheckLayout", ex)
            newEx.ErrorNumber = enuExceptionNumber.AU2x4205_CheckLayout_Error
            Trace.TraceError("Error : " & newEx.ToString)
            tool.TraceHelp.FinTrace(Me.GetType.ToString, "CheckLayout")
            Throw newEx
        End Try

    End Function
#End Region

End Class
