' Runs one graded PowerPoint exercise through the plugin base's lifecycle. PreInit checks the
' application and dialog state, empties the template folder and saves application settings. Init
' copies the exercise file into the working folder, opens it maximized and applies presentation
' settings, and InitComplete captures the active presentation, shows slide 1 and saves it. PreTest
' makes sure a presentation is open, and Test grades the captured presentation on a built-in
' document property, its name, where it is saved, its slide count and a JALRALOR1 tag on slide 1.
' TestComplete restores the settings and closes the files. The settings and the captured
' presentation live in two fields, so the methods must run in that order on one instance.
Imports System.Drawing
Imports System.Windows.Forms
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.PowerPoint
Friend Class AU2x4601
        Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

#Region "Declaration"

    ''' <summary>
    ''' Error numbers run consecutively from 2031902 to 2031909, one per method. Each method's
    ''' generic catch puts its own number on the WindowsApplicationException it builds, so a logged
    ''' number points to the phase that failed.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        ''' <summary>
        ''' Contants exception for "PreInit" methode
        ''' </summary>
        ''' <remarks></remarks>
        AU2x4601_PreInit_Error = 2031902

        ''' <summary>
        ''' Contants exception for "Init" methode
        ''' </summary>
        ''' <remarks></remarks>
        AU2x4601_Init_Error = 2031903

        ''' <summary>
        ''' Contants exception for "InitComplete" methode
        ''' </summary>
        ''' <remarks></remarks>
        AU2x4601_InitComplete_Error = 2031904

        ''' <summary>
        ''' Contants exception for "PreTest" methode
        ''' </summary>
        ''' <remarks></remarks>
        AU2x4601_PreTest_Error = 2031905

        ''' <summary>
        ''' Contants exception for "Test" methode
        ''' </summary>
        ''' <remarks></remarks>
        AU2x4601_Test_Error = 2031906

        ''' <summary>
        ''' Contants exception for "TestComplete" methode
        ''' </summary>
        ''' <remarks></remarks>
        AU2x4601_TestComplete_Error = 2031907

        ''' <summary>
        ''' Contants exception for "IsOnePresentationOpened" methode
        ''' </summary>
        ''' <remarks></remarks>
        AU2x4601_IsOnePresentationOpened_Error = 2031908

        ''' <summary>
        ''' Contants exception for "GetTemplatePresentation" methode
        ''' </summary>
        ''' <remarks></remarks>
        AU2x4601_GetTemplatePresentation_Error = 2031909

    End Enum

#Region "Private Properties"

    ''' <summary>
    ''' Filled by SaveParamApplication in PreInit. The same object is then passed to
    ''' SaveParamPresentation and FinalTasks in Init and to both restore calls in TestComplete, so
    ''' PreInit must have run on this instance first, or those calls receive Nothing.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
    ''' <summary>
    ''' Set in InitComplete from ActivePresentation and read by Test. TestComplete clears it again.
    ''' Test grades this captured object, not whatever presentation is active when Test runs.
    ''' </summary>
    Private oPresentation As Presentation = Nothing

#End Region

#End Region

#Region "Public Methods"

#End Region

#Region "Public Properties"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            'return Globally Unique Identifiers Class
            Return New System.Guid()
        End Get
    End Property

#End Region

#Region "Protected Methods"

#End Region

#Region "Protected Properties"

    ''' <summary>
    ''' Path of all files
    ''' </summary>
    ''' <remarks></remarks>
    Protected Shadows Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.Component.Paths
        Get
            ' Shadows hides the base member of the same name, so code in this class gets the
            ' PowerPoint component's Paths type, which offers FullTemplatePath and the indexed
            ' Paths(Resources) used below. The value is stored in pioPaths.
            Return pioPaths
        End Get
        Set(ByVal value As Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Overrides Methods"

    ''' <summary>
    ''' Pre-Init Method
    ''' </summary>
    ''' <returns>ReadyState</returns>
    ''' <remarks>Optionnal. Not call if not exist.</remarks>
    Public Overrides Function PreInit() As ReadyState

        ' Every exit path below, whether an early return, a rethrow or a normal end, calls
        ' FinTrace once to match this DebutTrace.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try

            ' The installation check runs before anything touches the disk. If it is not Ok, the
            ' template folder is not emptied and no settings are saved.
            Dim myReadyState As ReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            If myReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                'Fin trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return myReadyState
            End If

            ''Suppresion de tous les fichiers du dossier de sauvegarde
            FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))

            '' Vérifie que la boite de dialogue de la présentation est bien fermée
            myReadyState = My.Component.PreInit.IsDialogBoxClosed(Resources)

            ' A dialog that is still open stops PreInit before CommonTasks and before
            ' pioUserParameters is filled, so the caller gets that ReadyState to act on.
            If myReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                'Fin trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return myReadyState
            End If

            '-- Tasks common with AU[XX]3101 & AU[XX]4401 - New Page
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            'Save parameters in Powerpoint
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch myWindowsApplicationException As WindowsApplicationException
            ' Exceptions already wrapped by helper code pass through unchanged. A bare Throw keeps
            ' their original stack trace.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other failure is wrapped with the class name and the PreInit number, logged
            ' through Trace and then thrown.
            Dim myWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            myWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU2x4601_PreInit_Error
            Trace.TraceError("Error : " & myWindowsApplicationException.ToString)
            'Fin trace
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw myWindowsApplicationException
        End Try
        'Fin trace
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' On success the ReadyState comes from the base class. This override's own states are only
        ' returned when a check fails.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Init Method
    ''' </summary>
    ''' <returns>ReadyState</returns>
    ''' <remarks>Optionnal. Not call if not exist.</remarks>
    Public Overrides Function Init() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        ' The two FolderInfos describe separate copies from the same source folder. The first
        ' copies into the working folder, the second into the template folder.
        Dim myFileInfos As FileInfos
        Dim myFolderInfosList As FolderInfos
        Dim myFolderInfosList_2 As FolderInfos
        Dim myPresentation As Presentation = Nothing

        Try
            'Création d'un object FolderInfosList
            myFolderInfosList = New FolderInfos()
            ' File_SourceName_1 is copied into Paths(Resources) under the name
            ' File_DestinationName_1. Open below rebuilds the path from these same two values, so
            ' they must stay in step.
            myFolderInfosList.SourceFolder = Paths.SourceFilePath
            myFolderInfosList.DestinationFolder = Paths(Resources)
            myFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            myFolderInfosList.FileInfosList.Add(myFileInfos)
            FileSystem.FileCopy(myFolderInfosList)

            ' No FileInfos entry is added to this second list before FileCopy runs on it with the
            ' template folder as destination.
            myFolderInfosList_2 = New FolderInfos()
            myFolderInfosList_2.SourceFolder = Paths.SourceFilePath
            myFolderInfosList_2.DestinationFolder = Paths.FullTemplatePath(Resources)
            FileSystem.FileCopy(myFolderInfosList_2)

            My.Component.ApplicationManager.Application.Activate()
            ' The path is the copy's DestinationFolder combined with File_DestinationName_1 and
            ' normalized by GetFullPath. The tri-state arguments open it not read-only, not
            ' untitled and with a window.
            myPresentation = My.Component.ApplicationManager.Application.Presentations.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(myFolderInfosList.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue)

            ' The window is maximized only when Open returned a presentation.
            If Not IsNothing(myPresentation) Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = PpWindowState.ppWindowMaximized
            End If

            '-- Tasks common with AU[XX]4201 , AU[XX]4201 and AU[XX]4601 - Paste Text Frame
            My.Component.Init.SaveParamPresentation(pioUserParameters)

            '-- Tasks common with AU[XX]4301, AU[XX]4401, AU[XX]4501, AU[XX]4601, AU[XX]4701 - Drawing Text Frame
            My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)


        Catch myWindowsApplicationException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim myWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            myWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU2x4601_Init_Error
            Trace.TraceError("Error : " & myWindowsApplicationException.ToString)
            'Fin trace
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw myWindowsApplicationException
        Finally
            ' Only the local references are cleared. The opened presentation is not kept here, and
            ' InitComplete later takes it from ActivePresentation instead.
            myFolderInfosList = Nothing
            myFileInfos = Nothing
            myFolderInfosList_2 = Nothing
            myPresentation = Nothing
        End Try

        ' Reached only when no exception escaped. The final ReadyState comes from the base Init.
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' InitComplete Method
    ''' </summary>
    ''' <returns>ReadyState</returns>
    ''' <remarks>Optionnal. Not call if not exist.</remarks>
    Public Overrides Function InitComplete() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try

            ' With no presentation open, the whole block is skipped. oPresentation keeps its
            ' previous value, nothing is saved, and the base result is still returned.
            If My.Component.ApplicationManager.Application.Presentations.Count > 0 Then
                ' This capture is the object Test inspects. It is taken before CommonTasks, so it
                ' refers to whatever presentation was active at that moment.
                oPresentation = My.Component.ApplicationManager.Application.ActivePresentation

                '-- Tasks common with AU[XX]4101 , AU[XX]4201, AU[XX]4301, AU[XX]4401, AU[XX]4501, AU[XX]4601, AU[XX]4701 - Drawing Text Frame
                My.Component.InitComplete.CommonTasks(My.Component.ApplicationManager.Application.ActivePresentation)
                ' Switches to normal view on slide 1. The ribbon command FileSave then saves the
                ' presentation in place through ExecuteMso, as if the user had clicked Save.
                My.Component.InitComplete.ActiveSlide(PpViewType.ppViewNormal, 1, True)

                '-- Save presentation
                My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            End If

        Catch myWindowsApplicationException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim myWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            myWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU2x4601_InitComplete_Error
            Trace.TraceError("Error : " & myWindowsApplicationException.ToString)
            'Fin trace
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw myWindowsApplicationException
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' PreTest Method
    ''' </summary>
    ''' <returns>ReadyState</returns>
    ''' <remarks>Optionnal. Not call if not exist.</remarks>
    Public Overrides Function PreTest() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        ' The Finally below clears this local.
        Dim myPresentation As Presentation = Nothing

        Try
            '-- Tasks common with AU[XX]4101 , AU[XX]4201, AU[XX]4301, AU[XX]4401, AU[XX]4501, AU[XX]4601, AU[XX]4701 - Drawing Text Frame
            Dim myReadyState As ReadyState = My.Component.PreTest.CommonTasks(Resources)

            ' If CommonTasks is not Ok, PreTest returns at once and the application is not
            ' activated or checked for open presentations.
            If myReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                'Fin trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myReadyState
            End If

            ' PowerPoint is brought forward before the open-presentation check. A warning dialog
            ' that comes from that check then appears over the application the user works in.
            My.Component.ApplicationManager.Activate()

            ' Vérifie qu'une présentation est sous powerpoint : S'il n'y a pas de document ouvert, l'utilisateur reçoit un message
            myReadyState = IsOnePresentationOpened()

            ' A ShowDialogAndStartAgain state from IsOnePresentationOpened is passed up unchanged,
            ' warning message included.
            If myReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                'Fin trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myReadyState
            End If

        Catch myWindowsApplicationException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim myWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            myWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU2x4601_PreTest_Error
            Trace.TraceError("Error : " & myWindowsApplicationException.ToString)
            'Fin trace
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw myWindowsApplicationException
        Finally
            myPresentation = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' Success again defers to the base class for the returned ReadyState.
        Return MyBase.PreTest()

    End Function


    ''' <summary>
    ''' Test Method
    ''' </summary>
    ''' <returns>ReadyState</returns>
    ''' <remarks>Mandatory.</remarks>
    Public Overrides Function Test(ByRef result As Result) As ReadyState

        ' Each graded outcome sets Score to 0 or 100 with a message and returns Ok. Only an
        ' unexpected exception in the outer Try is thrown.
        Dim oTag As New Tag()
        Dim strTemplate As String = ""
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        ' result is ByRef and is replaced before anything else runs, so the caller never sees a
        ' previous Result.
        result = New Result()

        Try

            ' GetTemplatePresentation returns an empty string when reading the property fails,
            ' including when oPresentation is Nothing. The first check below therefore still runs.
            strTemplate = GetTemplatePresentation(oPresentation)

            ' This inner Try turns any exception from the first check into the same zero score and
            ' Html_Response_A message.
            Try

                ' VB's Or evaluates both sides. The presentation fails if the property is
                ' non-empty or if the last five characters of its lowercased FullName equal
                ' AppExt. For a FullName of length 20, Substring(15) takes characters 15 to 19. A
                ' FullName shorter than five characters, or a null oPresentation, throws here and
                ' is graded by the catch.
                If Not strTemplate = "" Or oPresentation.FullName.ToLower.Substring(oPresentation.FullName.Length - 5) = Resources.GetStringValue("AppExt") Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_A")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                End If


            Catch ex As Exception
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End Try

            ' Passes when the lowercased Name equals File_DestinationName_2 or
            ' File_DestinationName_3, either as it is or with AppExt appended. Only the Name side
            ' is lowercased, so those resource values must be lowercase to ever match.
            If Not oPresentation.Name.ToLower = Resources.GetStringValue("File_DestinationName_2") And Not oPresentation.Name.ToLower & Resources.GetStringValue("AppExt") = Resources.GetStringValue("File_DestinationName_2") And Not oPresentation.Name.ToLower = Resources.GetStringValue("File_DestinationName_3") And Not oPresentation.Name.ToLower & Resources.GetStringValue("AppExt") = Resources.GetStringValue("File_DestinationName_3") Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Passes when FullName equals the normalized full path of FullTemplatePath combined
            ' with File_DestinationName_2 or File_DestinationName_3, compared in lowercase. The
            ' middle alternative appends AppExt and joins folder and name by plain concatenation
            ' instead of Path.Combine, so it matches only when FullTemplatePath already ends with
            ' a separator.
            If Not oPresentation.FullName.ToLower = System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths.FullTemplatePath(Resources), Resources.GetStringValue("File_DestinationName_2"))).ToLower And Not oPresentation.FullName.ToLower & Resources.GetStringValue("AppExt") = (Paths.FullTemplatePath(Resources) & Resources.GetStringValue("File_DestinationName_3")).ToLower And Not oPresentation.FullName.ToLower = System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths.FullTemplatePath(Resources), Resources.GetStringValue("File_DestinationName_3"))).ToLower Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'Check if the number of slides equals 1
            If oPresentation.Slides.Count <> 1 Then
                result.Score = 0
                ' #1 is replaced by the actual slide count, for example 3. A presentation with
                ' zero slides also fails this check, so Item(1) below always has a slide to read.
                result.Message = Resources.GetStringValue("Html_Response_D").Replace("#1", oPresentation.Slides.Count.ToString())
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'Check if an JALRALOR tag is in the first slide
            Dim oSlide As Slide = oPresentation.Slides.Item(1)
            ' Slides.Item is 1-based. Only the first slide is searched for the JALRALOR1 tag.
            If Not oTag.CheckTag(oSlide, "JALRALOR1") Then
                ' This is the last failing check. Reaching the 100 score below needs every earlier
                ' check to have passed.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'Le score est de 100%
            result.Score = 100
            ' The full score uses the shared HtmlWellDone text and not one of the numbered
            ' Html_Response messages.
            result.Message = Resources.HtmlWellDone

        Catch myWindowsApplicationException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            ' Failures outside the inner Try, for example from the name, path, slide or tag
            ' checks, are wrapped with the Test number and thrown, so no Result is graded.
            Dim myWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            myWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU2x4601_Test_Error
            Trace.TraceError("Error : " & myWindowsApplicationException.ToString)
            'Fin trace
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw myWindowsApplicationException
        Finally
            oTag = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Test does not call the base Test; it returns its own Ok state.
        Return New ReadyState(ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' TestComplete Method
    ''' </summary>
    ''' <returns>ReadyState</returns>
    ''' <remarks>Optionnal. Not call if not exist.</remarks>
    Public Overrides Function TestComplete() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            '-- Tasks common with AU[XX]4101 , AU[XX]4201, AU[XX]4301, AU[XX]4401, AU[XX]4501, AU[XX]4601, AU[XX]4701 - Drawing Text Frame
            Dim myReadyState As ReadyState = My.Component.TestComplete.CommonTasks(Resources)

            ' Any state other than Ok from CommonTasks skips every restore and close step below.
            If myReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then

                ' Any state other than Ok ends TestComplete here. A None first closes the files
                ' in both folders, and a failure there is returned in place of the warning.
                If myReadyState.ReadyState = ReadyState.EnuReadyState.None Then
                    'Close all the files in the Jalralor folders
                    Dim myReadyState_2 As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    ' A failing close replaces the None state as the return value, so the caller
                    ' handles the close failure first.
                    If myReadyState_2.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        'Fin trace
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return myReadyState_2
                    End If

                End If

                'Fin trace
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                ' When the closes succeed, or the state was not None, the CommonTasks state itself
                ' is returned.
                Return myReadyState
            End If


            '-- Tasks common with AU[XX]4201 and AU[XX]4601 - Paste Text Frame
            '-- Restore parameters in Powerpoint
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

            '-- Close working file
            My.Component.TestComplete.CloseWorkingFile(Resources, 3)

            '-- TDS 1695
            myReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' A non-Ok result from CloseOtherFiles returns here, so RestoreParamApplication and
            ' the folder cleanup below do not run on this path.
            If myReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                'Fin trace
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return myReadyState
            End If

            '-- Restore parameters in Powerpoint
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            '-- Close All files in Jalralor folder
            myReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            ' Both the working folder and the template folder are passed, which are the same two
            ' folders Init copied into.
            If myReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                'Fin trace
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return myReadyState
            End If

            ' QuitAppForHiddenPresentation runs only after the presentation reference is dropped
            ' here.
            oPresentation = Nothing

            '-- TDS 2629
            My.Component.TestComplete.QuitAppForHiddenPresentation()

        Catch myWindowsApplicationException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            ' Any other failure is wrapped with the TestComplete number, logged and thrown, after
            ' the Finally has cleared oPresentation.
            Dim myWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            myWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU2x4601_TestComplete_Error
            Trace.TraceError("Error : " & myWindowsApplicationException.ToString)
            'Fin trace
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw myWindowsApplicationException
        Finally
            ' Finally also runs on every early Return above, so the captured presentation is
            ' released on every exit path, not only on success.
            oPresentation = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' After a full cleanup, the returned state comes from the base TestComplete.
        Return MyBase.TestComplete()

    End Function

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Check if only one presentation is opened
    ''' </summary>
    ''' <returns>ReadyState</returns>
    ''' <remarks>No</remarks>
    Private Function IsOnePresentationOpened() As ReadyState

        ' The message is filled in and returned only when no presentation is open.
        Dim myMessage As New MessageBoxContent
        TraceHelp.DebutTrace(Me.GetType.ToString, "IsOnePresentationOpened")

        Try
            ' Only a count of zero fails. One, two or more open presentations all return Ok,
            ' whatever this method's name suggests.
            If My.Component.ApplicationManager.Application.Presentations.Count = 0 Then
                With myMessage
                    .Message = Resources.GetStringValue("General_Message_C")
                    .Title = Resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Exclamation
                End With

                Trace.TraceInformation("Retour : ShowDialogAndStartAgain")
                'Fin trace
                TraceHelp.FinTrace(Me.GetType.ToString, "IsOnePresentationOpened", "ShowDialogAndStartAgain")
                ' ShowDialogAndStartAgain carries the warning text, title, OK button and
                ' exclamation icon for the caller to display before the step is run again.
                Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, myMessage)
            End If

            Trace.TraceInformation("Retour : Ok")
            'Fin trace
            TraceHelp.FinTrace(Me.GetType.ToString, "IsOnePresentationOpened", "Ok")
            Return New ReadyState(ReadyState.EnuReadyState.Ok)
        Catch myWindowsApplicationException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "IsOnePresentationOpened")
            Throw
        Catch ex As Exception
            ' Unlike the other wrappers, this message does not include the class name. The
            ' IsOnePresentationOpened number still identifies where it came from.
            Dim myWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la récupération d'une présentation de l'AU en cours", ex)
            myWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU2x4601_IsOnePresentationOpened_Error
            Trace.TraceError("Error : " & myWindowsApplicationException.ToString)
            'Fin trace
            TraceHelp.FinTrace(Me.GetType.ToString, "IsOnePresentationOpened")
            Throw myWindowsApplicationException
        End Try

    End Function

    ''' <summary>
    ''' Reads the built-in document property at index 6 and returns its value as a string, or an
    ''' empty string when the read fails.
    ''' </summary>
    Private Function GetTemplatePresentation(ByVal oPresentation As Presentation) As String

        Dim sTemplate As String = ""
        TraceHelp.DebutTrace(Me.GetType.ToString, "GetTemplatePresentation")
        Dim objprop As Object
        Dim objprops As Object

        Try
            ' The three InvokeMember calls use late binding on the COM objects:
            ' BuiltInDocumentProperties, then Item with the index 6 as its argument, then Value.
            ' Each call uses the runtime type of the object it is made on.
            objprop = oPresentation.GetType.InvokeMember("BuiltInDocumentProperties", System.Reflection.BindingFlags.GetProperty, Nothing, oPresentation, New Object() {})
            objprops = objprop.GetType.InvokeMember("Item", System.Reflection.BindingFlags.GetProperty, Nothing, objprop, New Object() {6})
            ' CStr converts the property value. VB's = treats Nothing and an empty string as
            ' equal, so the caller's comparison with an empty string does not depend on which of
            ' the two comes back.
            sTemplate = CStr(objprops.GetType.InvokeMember("Value", System.Reflection.BindingFlags.GetProperty, Nothing, objprops, New Object() {}))
            'Fin trace
            TraceHelp.FinTrace(Me.GetType.ToString, "GetTemplatePresentation", "sTemplate")
            Return sTemplate


        Catch myWindowsApplicationException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "GetTemplatePresentation")
            Throw
        Catch ex As Exception
            ' The failure is logged with the GetTemplatePresentation number, but this exception is
            ' never thrown. The empty string returned below lets Test go on to its own first
            ' check.
            Dim myWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase du GetTemplatePresentation de la classe : " & Me.GetType.ToString, ex)
            myWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU2x4601_GetTemplatePresentation_Error
            Trace.TraceError("Error : " & myWindowsApplicationException.ToString)
            'Fin trace
            TraceHelp.FinTrace(Me.GetType.ToString, "GetTemplatePresentation", "")
            Return ""
        Finally
            ' Finally runs before either Return takes effect, so both late-bound references are
            ' released on success and on failure.
            objprop = Nothing
            objprops = Nothing
        End Try

    End Function

#End Region

End Class
