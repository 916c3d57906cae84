' Prepares, grades and tears down one PowerPoint exercise by overriding the base manager's phase
' functions. PreInit checks the application, empties the template folder and saves the user's
' application settings in pioUserParameters. Init copies and opens the working file, and
' InitComplete shows and tags slide 3 and saves it. PreTest confirms the working presentation is
' the one open, and Test grades the second text line of a tagged shape on slide 3. TestComplete
' restores the saved settings and closes files, so PreInit must run before Init and TestComplete
' read pioUserParameters. Each phase rethrows WindowsApplicationException as is and wraps any
' other exception with its own number from enuExceptionNumber.
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
#Region "Class de réponse"
''' <summary>
''' Overrides the base Manager's phases. All of them except Test return the base implementation's
''' result on the success path, while Test builds its own Ok state.
''' </summary>
Class AU2x4112
    Inherits V1.AssignedUnit.Manager

    ''' <summary>
    ''' Filled by PreInit from SaveParamApplication, then passed to SaveParamPresentation and
    ''' FinalTasks in Init and to both Restore calls in TestComplete. It stays Nothing if PreInit
    ''' has not reached that line.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
    Private iStartTag As Int32

#Region "Constructeur"
    Public Sub New()
        MyBase.New()
        'Instantiation du manager dans le constructeur.
        'Pas d'initialisation des variables globales.
    End Sub
#End Region

#Region "Constantes"

    ''' <summary>
    ''' Casts the base field pioPaths, so reading throws InvalidCastException if it holds another
    ''' type. The code both indexes it with Resources through the type's default property, giving
    ''' the working folder, and calls FullTemplatePath and SourceFilePath on it.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Enumération"
    ''' <summary>
    ''' Numbers assigned to the wrapping WindowsApplicationException in the catch blocks: one for
    ''' each phase, plus one for IsTextValid. They are consecutive from 2031392 to 2031398.
    ''' </summary>
    Friend Enum enuExceptionNumber
        ''' <summary>
        ''' Une erreur a eu lieu lors de la pré-initialisation de la classe
        ''' </summary>
        ''' <remarks></remarks>
        AU2x4112_PreInit_Error = 2031392
        ''' <summary>
        ''' Une erreur a eu lieu lors de l'initialisation de la classe
        ''' </summary>
        ''' <remarks></remarks>
        AU2x4112_Init_Error = 2031393
        ''' <summary>
        ''' Une erreur a eu lieu pendant la phase de post-initialisation de la classe
        ''' </summary>
        ''' <remarks></remarks>
        AU2x4112_InitComplete_Error = 2031394
        ''' <summary>
        ''' Une erreur a eu lieu pendant la phase de pré-test de l'affectation
        ''' </summary>
        ''' <remarks></remarks>
        AU2x4112_PreTest_Error = 2031395
        ''' <summary>
        ''' Une erreur a eu lieu pendant la phase de test de l'affectation
        ''' </summary>
        ''' <remarks></remarks>
        AU2x4112_Test_Error = 2031396
        ''' <summary>
        ''' Une erreur a lieu pendant la publication de l'affectation
        ''' </summary>
        ''' <remarks></remarks>
        AU2x4112_TestComplete_Error = 2031397
        ''' <summary>
        ''' Une erreur de création de texte dans la zone texte
        ''' </summary>
        ''' <remarks></remarks>
        AU2x4112_IsTextValid_Error = 2031398
    End Enum
#End Region

#Region "Propriétés"
    ''' <summary>
    ''' Cette méthode retourne un guid alphanumérique qui identifie de façon unique la classe associée à l'unité affectée sur laquelle on travaille.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>Lecture seule</remarks>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property
#End Region


#Region "ReadyState"

    'Initialise l'environnement nécessaire
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        ' Each check's ReadyState is assigned through the function name, so Exit Function returns
        ' the first non-Ok result and MyBase.PreInit runs only when every check passed.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try


            'Check if Office Application is installing
            PreInit = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            If PreInit.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Exit Function
            End If

            ' Runs after the install check but before the dialog check, so a failing dialog check
            ' still leaves the template folder emptied.
            FileSystem.EmptyTheFolder(Me.Paths.FullTemplatePath(Me.Resources))


            'Check if a dialogbox is opened
            PreInit = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If PreInit.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Exit Function
            End If

            ' CustomApplicationLibrary
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)

            ' These saved application settings are what RestoreParamApplication puts back in
            ' TestComplete.
            Me.pioUserParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

        Catch ex2 As WindowsApplicationException

            'Ex Wae
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' The exception is rethrown unchanged to keep its own error number; the trace is
            ' closed first because the code after the Try is skipped.
            Throw

        Catch ex As Exception

            'Ex systeme
            Dim ex2 As WindowsApplicationException

            ' Any other failure is wrapped with the original as inner exception, tagged
            ' AU2x4112_PreInit_Error and logged before rethrowing.
            ex2 = New WindowsApplicationException( _
            "Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            ex2.ErrorNumber = enuExceptionNumber.AU2x4112_PreInit_Error
            Trace.TraceError("Error : " & ex2.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw ex2

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit()

    End Function

    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        ' Unlike PreInit, Init has no ReadyState checks. Every failure surfaces as an exception,
        ' and MyBase.Init is reached only if nothing threw.
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim oFileInfos As FileInfos
        Dim oFolderInfos As FolderInfos
        Dim NewFolder As FolderInfos = Nothing
        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        Try

            oFolderInfos = New FolderInfos
            ' The working folder from Paths(Resources) is the same folder PreTest and TestComplete
            ' later use to find and close the file.
            oFolderInfos.SourceFolder = MyClass.Paths.SourceFilePath
            oFolderInfos.DestinationFolder = MyClass.Paths(Me.Resources)


            ' A single FileInfos entry, so FileCopy copies exactly one file, renaming
            ' File_SourceName_1 to File_DestinationName_1. The CType throws if Resources is not a
            ' V1.ResourceManager, and that is wrapped as AU2x4112_Init_Error.
            oFileInfos = New FileInfos(CType(Me.Resources, V1.ResourceManager).GetStringValue("File_SourceName_1"), CType(Me.Resources, V1.ResourceManager).GetStringValue("File_DestinationName_1"))

            oFolderInfos.FileInfosList.Add(oFileInfos)
            FileSystem.FileCopy(oFolderInfos)

            My.Component.ApplicationManager.Application.Activate()

            ' The interop arguments are ReadOnly false, Untitled false and WithWindow true, so the
            ' copy opens editable under its own name in a visible window. The full path is the
            ' same one PreTest rebuilds.
            oPresentation = My.Component.ApplicationManager.Application.Presentations.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(oFolderInfos.DestinationFolder, CType(Me.Resources, V1.ResourceManager).GetStringValue("File_DestinationName_1"))), Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoTrue)

            If oPresentation IsNot Nothing Then
                ' The window is maximized only when Open returned a presentation.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If


            ' Presentation settings are saved into the same pioUserParameters before FinalTasks
            ' receives it; TestComplete restores them with RestoreParamPresentation.
            My.Component.Init.SaveParamPresentation(Me.pioUserParameters)
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths, Me.pioUserParameters)

        Catch ex2 As WindowsApplicationException

            'Ex Wae
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As Exception

            'Ex systeme
            Dim ex2 As WindowsApplicationException

            ex2 = New WindowsApplicationException( _
            "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            ex2.ErrorNumber = enuExceptionNumber.AU2x4112_Init_Error
            Trace.TraceError("Error : " & ex2.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw ex2
        Finally
            oFolderInfos = Nothing
            oFileInfos = Nothing
            NewFolder = Nothing
            oPresentation = Nothing

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            ' With no open presentation, all steps are skipped and the base InitComplete result is
            ' still returned.
            If My.Component.ApplicationManager.Application.Presentations.Count > 0 Then


                ' Slide 3 is the slide Test reads and the one whose shapes are tagged next.
                My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 3, True)

                My.Component.InitComplete.CommonTasks(My.Component.ApplicationManager.Application.ActivePresentation)

                My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 3, False)


                ' Runs the ribbon Save command so the tagged presentation is written to the
                ' working file before grading.
                My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            End If
        Catch ex2 As WindowsApplicationException

            'Ex Wae
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As Exception

            'Ex systeme
            Dim ex2 As WindowsApplicationException

            ex2 = New WindowsApplicationException( _
            "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            ' The message matches Init's, so only this error number tells the two phases apart.
            ex2.ErrorNumber = enuExceptionNumber.AU2x4112_InitComplete_Error
            Trace.TraceError("Error : " & ex2.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw ex2

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            ' The checks after this one need the application active and the presentation found, so
            ' their order matters. For example, if GetPresentation fails, IsPresentationActive,
            ' TagOk and SlidesOk are never called.
            PreTest = My.Component.PreTest.CommonTasks(Me.Resources)
            ' PreTest checks run in order. The first non-Ok result is returned, and the
            ' base PreTest is skipped.
            If PreTest.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Exit Function
            End If

            'Activation
            My.Component.ApplicationManager.Activate()

            'Get presentation
            PreTest = My.Component.PreTest.GetPresentation(Me.Resources, oPresentation, System.IO.Path.GetFullPath(System.IO.Path.Combine(MyClass.Paths(Me.Resources), CType(Me.Resources, V1.ResourceManager).GetStringValue("File_DestinationName_1"))))
            If PreTest.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Exit Function
            End If

            PreTest = My.Component.PreTest.IsPresentationActive(Me.Resources, oPresentation)
            If PreTest.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Exit Function
            End If


            PreTest = My.Component.PreTest.TagOk(Me.Resources, oPresentation)
            If PreTest.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Exit Function
            End If

            ' SlidesOk gets the value 5 along with the presentation.
            PreTest = My.Component.PreTest.SlidesOk(Me.Resources, oPresentation, 5)
            If PreTest.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Exit Function
            End If

        Catch ex2 As WindowsApplicationException

            'Ex Wae
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception

            'Ex systeme
            Dim ex2 As WindowsApplicationException

            ex2 = New WindowsApplicationException( _
            "Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            ex2.ErrorNumber = enuExceptionNumber.AU2x4112_PreTest_Error
            Trace.TraceError("Error : " & ex2.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw ex2
        Finally
            oPresentation = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' Reached only when all five checks returned Ok.
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' The caller's result is replaced by a new Result. Each failed check sets score 0 and a
    ''' message from one of the resource keys Html_Response_A to G, while success sets 100 and
    ''' HtmlWellDone.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim c_presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Dim currentTag As New Tools.Tag
        Dim curTag As New Tools.Tag.ShapeState
        Dim titleTxtFrame As Microsoft.Office.Interop.PowerPoint.TextFrame = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        ' Read before the Try, so a failure here is not wrapped as AU2x4112_Test_Error and the
        ' Test trace is not closed.
        c_presentation = My.Component.ApplicationManager.Application.ActivePresentation
        Try

            ' A wrong answer returns Ok with score 0. Only exceptions signal that grading
            ' itself failed. The layout must be ppLayoutObject, or no further checks run.
            If c_presentation.Slides(3).Layout <> Microsoft.Office.Interop.PowerPoint.PpSlideLayout.ppLayoutObject Then


                result.Score = 0
                result.Message = CType(Me.Resources, V1.ResourceManager).GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' The loop stops at the first missing tag, so afterwards curTag holds the result
            ' for the last tag checked. If both are found, that is "JALRALOR2", and its
            ' ShapeIndex is the shape graded below. If "JALRALOR1" is missing, the loop exits
            ' early with LessShape set.
            For i As Int32 = 1 To 2

                ' Looks up a shape on slide 3 by the tag names "JALRALOR1" and then "JALRALOR2".
                curTag = currentTag.CheckPresentationShape(c_presentation, 3, "JALRALOR" & i, False)

                If curTag.LessShape Then
                    Exit For
                End If

            Next


            ' Slide 3 has the right layout but lacks one of the tagged shapes, giving response B.
            If curTag.LessShape Then

                'Locate the good shape in the slide 
                result.Score = 0
                result.Message = CType(Me.Resources, V1.ResourceManager).GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If


            ' ShapeIndex comes from the last loop pass, so this is the shape tagged
            ' "JALRALOR2", not "JALRALOR1".
            titleTxtFrame = c_presentation.Slides(3).Shapes(curTag.ShapeIndex).TextFrame

            ' Lines(-1, -1) passes the interop default arguments. A count below 2 means there is
            ' no second line to grade, so response G is returned before any line-2 access.
            If titleTxtFrame.TextRange.Lines(-1, -1).Count < 2 Then

                result.Score = 0
                result.Message = CType(Me.Resources, V1.ResourceManager).GetStringValue("Html_Response_G")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_G")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            ' Lines(2, 1) is the second line. A length of 1, for example a lone paragraph mark,
            ' means nothing was typed there and gives response D.
            If titleTxtFrame.TextRange.Lines(2, 1).Length = 1 Then

                result.Score = 0
                result.Message = CType(Me.Resources, V1.ResourceManager).GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            ' Result 1 - Check Line 1
            If titleTxtFrame.TextRange.Lines(2, -1).Text.ToLower = CType(Me.Resources, V1.ResourceManager).GetStringValue("Var_TextLine1").ToLower & vbCr Then

                result.Score = 0
                result.Message = CType(Me.Resources, V1.ResourceManager).GetStringValue("Html_Response_C")

                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            If Not IsTextValid(titleTxtFrame) Then

                result.Score = 0
                result.Message = CType(Me.Resources, V1.ResourceManager).GetStringValue("Html_Response_F")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_F")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            ' Result 2 - Check Line 2
            If Not Left$(titleTxtFrame.TextRange.Lines(2, 1).Text, CInt(CType(Me.Resources, V1.ResourceManager).GetStringValue("Var_LengthText2"))) = CType(Me.Resources, V1.ResourceManager).GetStringValue("Var_TextLine2") Or titleTxtFrame.TextRange.Lines(2, 1).Text.Length > CInt(CType(Me.Resources, V1.ResourceManager).GetStringValue("Var_TextLine2WithCode")) Then

                result.Score = 0
                result.Message = CType(Me.Resources, V1.ResourceManager).GetStringValue("Html_Response_E").Replace("#1", titleTxtFrame.TextRange.Lines(2, 1).TrimText.Text)
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            ' Reached only when every earlier check passed. This message comes from the Resources
            ' property rather than GetStringValue.
            result.Score = 100
            result.Message = Resources.HtmlWellDone


        Catch ex2 As WindowsApplicationException
            'Ex Wae
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            'Ex systeme
            Dim ex2 As WindowsApplicationException
            ex2 = New WindowsApplicationException( _
            "Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            ex2.ErrorNumber = enuExceptionNumber.AU2x4112_Test_Error
            Trace.TraceError("Error : " & ex2.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw ex2
        Finally
            c_presentation = Nothing
            currentTag = Nothing
            curTag = Nothing
            titleTxtFrame = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            ' When CommonTasks returns None, the folders are still closed. A non-Ok close result
            ' is returned, but if the close succeeds the None result from CommonTasks is returned.
            ' Any other non-Ok state is returned at once without closing anything.
            TestComplete = My.Component.TestComplete.CommonTasks(Me.Resources)
            If TestComplete.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If TestComplete.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    'Close all files in the Jalralor Folders -  For GDI GDP and QDP
                    Dim readyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return readyState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Exit Function

            End If

            'Restore saved user param
            My.Component.TestComplete.RestoreParamPresentation(Me.pioUserParameters)

            'Close Working File
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            'Close all files (po, ppt, doc)
            TestComplete = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' A non-Ok result here skips restoring the application settings, closing the folders
            ' and quitting.
            If TestComplete.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Exit Function
            End If

            'Restore saved user param
            My.Component.TestComplete.RestoreParamApplication(Me.pioUserParameters)

            'Close all files in the Jalralor Folders -  For GDI GDP and QDP
            TestComplete = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Me.Resources)
            If TestComplete.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Exit Function
            End If

            ' Quit the application (hidden)
            My.Component.TestComplete.QuitAppForHiddenPresentation()

        Catch ex2 As WindowsApplicationException

            'Ex Wae
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception

            'Ex systeme
            Dim ex2 As WindowsApplicationException

            ex2 = New WindowsApplicationException( _
            "Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            ex2.ErrorNumber = enuExceptionNumber.AU2x4112_TestComplete_Error
            Trace.TraceError("Error : " & ex2.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw ex2

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region
    Private Function IsTextValid(ByVal oTextFrame As Microsoft.Office.Interop.PowerPoint.TextFrame) As Boolean
        TraceHelp.DebutTrace(Me.GetType.ToString, "IsTextValid")
        Try

            'Remove white space charactere (manual return line + tab) of the textframe and test it
            ' OU sinon ligne de texte composée de spaces
            If oTextFrame.TextRange.Lines(2, 1).Characters(1, -1).Text = " " Or Asc(oTextFrame.TextRange.Lines(2, 1).Characters(1, -1).Text) = 9 Then
                ' " " = (1) 1 space ;  9 = (2) Tabulation
                TraceHelp.FinTrace(Me.GetType.ToString, "IsTextValid", "False")
                Return False
            End If

            ' Takes the last two characters. For example, "abc " plus vbCr ends with " " and vbCr,
            ' so it returns False. Text shorter than two characters makes Substring throw, and
            ' that is wrapped below.
            If oTextFrame.TextRange.Lines(2, 1).Text.Substring(oTextFrame.TextRange.Lines(2, 1).Text.Length - 2) = " " & vbCr Then
                TraceHelp.FinTrace(Me.GetType.ToString, "IsTextValid", "False")
                Return False
            ElseIf Right$(oTextFrame.TextRange.Lines(2, 1).Text, 4) = vbTab & vbCr & vbLf Or _
                    Right$(oTextFrame.TextRange.Lines(2, 1).Text, 4) = " " & vbCr & vbLf Then
                TraceHelp.FinTrace(Me.GetType.ToString, "IsTextValid", "False")
                Return False
            End If

            TraceHelp.FinTrace(Me.GetType.ToString, "IsTextValid", "True")
            Return True

        Catch ex2 As WindowsApplicationException

            'Ex Wae
            TraceHelp.FinTrace(Me.GetType.ToString, "IsTextValid")
            Throw

        Catch ex As Exception

            'Ex systeme
            Dim ex2 As WindowsApplicationException

            ' Wrapped with AU2x4112_IsTextValid_Error. Test's own catch then rethrows it unchanged
            ' as a WindowsApplicationException.
            ex2 = New WindowsApplicationException( _
            "Une erreur est survenue durant la fonction IsTextValid", ex)
            ex2.ErrorNumber = enuExceptionNumber.AU2x4112_IsTextValid_Error
            Trace.TraceError("Error : " & ex2.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "IsTextValid")
            Throw ex2

        End Try
    End Function


End Class
#End Region
