' Runs one graded PowerPoint exercise through the host's phases: PreInit, Init, InitComplete,
' PreTest, Test and TestComplete. Most phases call helpers under My.Component, return any non-Ok
' ReadyState at once, and otherwise finish with the base implementation. Init copies a source file
' into the working folder and opens it. InitComplete tags slide 2, stores its paragraph count in
' iNbPar and saves, and Test grades slide 2 against that count and resource strings. Parameters
' saved in PreInit live in pioUserParameters until TestComplete restores them, so the phases must
' run in this order on one instance.
Imports System.IO
Imports System.Diagnostics.Trace
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component

Friend Class AU2x4115
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

#Region "Déclarations"

    ''' <summary>
    ''' Enumération des numéros d'erreurs de cette classe
    ''' </summary>
    Friend Enum enuExceptionNumber
        ''' <summary>
        ''' Consecutive error numbers, one for each phase plus ShapesOK. Each catch block sets its
        ''' phase's value as ErrorNumber when it wraps an unexpected exception, so the number shows
        ''' where the failure happened.
        ''' </summary>
        AU2x4115_PreInit_Error = 2031418
        AU2x4115_Init_Error = 2031419
        AU2x4115_InitComplete_Error = 2031420
        AU2x4115_PreTest_Error = 2031421
        AU2x4115_Test_Error = 2031422
        AU2x4115_TestComplete_Error = 2031423
        AU2x4115_ShapesOK_Error = 2031424
    End Enum

#End Region

#Region "Propriétés"
    ''' <summary>
    ''' Filled by PreInit from SaveParamApplication, then extended by Init's SaveParamPresentation.
    ''' TestComplete hands it back to the two restore calls. It stays Nothing when PreInit returned
    ''' early or threw before that step.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

    ''' <summary>
    ''' Paragraph count of the second shape on slide 2, recorded in InitComplete after tagging. Test
    ''' compares the live count against it. It keeps its initial 0 when InitComplete found no open
    ''' presentation.
    ''' </summary>
    Private iNbPar As Integer = 0

#Region "Common"

    ''' <summary>
    ''' GUID.
    ''' </summary>
    ''' <value>The GUID.</value>
    ''' <returns>The GUID.</returns>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Dim riid As System.Guid
            Return riid
        End Get
    End Property

    ''' <summary>
    ''' Default paths accessor.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            ' Shadows hides the inherited member of the same name, so code in this class reads and
            ' writes pioPaths through this accessor. Component.Paths is used both as an object
            ' (SourceFilePath, FullTemplatePath) and through its default indexed property with
            ' Resources.
            Return Me.pioPaths
        End Get
        Set(ByVal Value As Component.Paths)
            Me.pioPaths = Value
        End Set
    End Property
#End Region

#End Region

#Region "Phase du point"

#Region "PREINIT - Pré initialisation"


    ''' <summary>
    ''' Réaliser la préinitialisation de la 
    ''' remédiation en exécutant plusieurs composants.
    ''' </summary>
    ''' <returns>
    ''' <see cref="Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState">AssignedUnit.ReadyState</see>
    ''' </returns>
    Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        ' Every exit path below, whether a return or a throw, calls FinTrace with the same method
        ' name, so start and end trace entries stay paired. The other phases follow the same
        ' pattern.
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim oReaRetour As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
            ' Any state other than Ok is returned at once, so the later steps and base
            ' PreInit do not run.
            oReaRetour = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            If oReaRetour.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReaRetour
            End If

            ' Runs only after the installation check returned Ok, so an early return leaves the
            ' template folder untouched.
            FileSystem.EmptyTheFolder(Me.Paths.FullTemplatePath(Me.Resources))

            oReaRetour = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If oReaRetour.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReaRetour
            End If

            ' Common tasks run before the parameters are saved. The object returned next is the
            ' one later changed by Init and restored in TestComplete.
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)

            ' --- Gestion des paramètres utilisateur à sauvegarder Debut
            Me.pioUserParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)
            ' --- Gestion des paramètres utilisateur à sauvegarder Fin


        Catch exep As Common.Exceptions.WindowsApplicationException
            ' An exception already of the wrapper type passes through unchanged with Throw,
            ' keeping its own error number and stack trace; only the trace is closed here.
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch ex As Exception
            ' Any other exception is wrapped with the runtime type name in the message and the
            ' original as inner exception, then tagged with this phase's number.
            Dim appexep As New Common.Exceptions.WindowsApplicationException( _
            "Une erreur est survenue durant la phase de pré - initialisation de la classe : " & _
            Me.GetType.ToString, ex)
            appexep.ErrorNumber = enuExceptionNumber.AU2x4115_PreInit_Error
            TraceError("Error : " & appexep.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw appexep
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Base PreInit is reached only when every check above returned Ok.
        Return MyBase.PreInit()
    End Function


#End Region

#Region "INIT - Initialisation"

    ''' <summary>
    ''' Réaliser l'initialisation de la remédiation.
    ''' </summary>
    ''' <returns>
    ''' <see cref="Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState">AssignedUnit.ReadyState</see>
    ''' </returns>
    Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim oFoldInfos As FolderInfos
        Dim oFileInfos As FileInfos
        Dim oNewFolderInfos As FolderInfos
        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Try
            ' Builds a one-file copy job: File_SourceName_1 from the source folder to
            ' File_DestinationName_1 in the working folder that Paths(Resources) returns.
            oFoldInfos = New FolderInfos()
            oFoldInfos.SourceFolder = Me.Paths.SourceFilePath
            oFoldInfos.DestinationFolder = Me.Paths(Me.Resources)
            oFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            oFoldInfos.FileInfosList.Add(oFileInfos)
            FileSystem.FileCopy(oFoldInfos)

            My.Component.ApplicationManager.Application.Activate()
            ' Opens the copy, not the source, so the exercise edits the working file. The path
            ' uses the same folder and file name that PreTest later passes to GetPresentation.
            oPresentation = My.Component.ApplicationManager.Application.Presentations.Open(Path.GetFullPath(Path.Combine(oFoldInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            ' The window is maximized only when Open returned a presentation; ActiveWindow is then
            ' the window of the file just opened.
            If Not oPresentation Is Nothing Then My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized

            My.Component.Init.SaveParamPresentation(Me.pioUserParameters)

            ' FinalTasks receives the same parameters object after the presentation settings have
            ' been added to it.
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths, pioUserParameters)

        Catch exep As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As Exception
            Dim appexep As New Common.Exceptions.WindowsApplicationException( _
            "Une erreur est survenue durant la phase d'initialisation de la classe : " & _
            Me.GetType.ToString, ex)
            appexep.ErrorNumber = enuExceptionNumber.AU2x4115_Init_Error
            TraceError("Error : " & appexep.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw appexep
        Finally
            ' Runs on success and on failure alike; it only drops the .NET references held in the
            ' locals.
            oFoldInfos = Nothing
            oFileInfos = Nothing
            oNewFolderInfos = Nothing
            oPresentation = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function
#End Region

#Region "INITCOMPLETE - Fin d'initialisation"
    ''' <summary>
    ''' Réaliser la fin d'initialisation de la remédiation.
    ''' </summary>
    ''' <returns>
    ''' <see cref="Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState">AssignedUnit.ReadyState</see>
    ''' </returns>
    Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try

            ' With no presentation open, every step is skipped, iNbPar keeps 0 and the base
            ' InitComplete still runs.
            If My.Component.ApplicationManager.Application.Presentations.Count > 0 Then
                Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation
                oPresentation = My.Component.ApplicationManager.Application.ActivePresentation()
                My.Component.InitComplete.CommonTasks(oPresentation)

                ' ShapesOK later requires each shape on slide 2 to carry the tag "JALRALOR"
                ' followed by its index, so the tagging here must cover that slide.
                My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 2, False)

                ' Shows slide 2 in normal view.
                My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 2, True)

                ' Reads shape 2 of slide 2, the same shape Test inspects. If slide 2 or its second
                ' shape is absent, the COM error is wrapped with the InitComplete error number.
                iNbPar = My.Component.ApplicationManager.Application.ActivePresentation.Slides( _
                2).Shapes(2).TextFrame.TextRange.Paragraphs.Count

                ' Saves the active presentation through the FileSave ribbon command, after the
                ' tags have been applied.
                My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")
            End If


        Catch exep As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As Exception
            Dim appexep As New Common.Exceptions.WindowsApplicationException( _
            "Une erreur est survenue durant la phase d'initialisation de la classe : " & _
            Me.GetType.ToString, ex)
            appexep.ErrorNumber = enuExceptionNumber.AU2x4115_InitComplete_Error
            TraceError("Error : " & appexep.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw appexep
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function
#End Region

#Region "PRETEST - Pré Test"
    ''' <summary>
    ''' Réaliser les pré-tests.
    ''' </summary>
    ''' <returns>
    ''' <see cref="Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState">AssignedUnit.ReadyState</see>
    ''' </returns>
    Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Try
            Dim oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
            ' The checks run in a fixed order and stop at the first non-Ok state. GetPresentation
            ' has to fill oPresentation before IsPresentationActive, TagOk and SlidesOk can
            ' inspect it.
            oReadyState = My.Component.PreTest.CommonTasks(Me.Resources)

            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            My.Component.ApplicationManager.Activate()

            ' oPresentation is filled by reference. The path is rebuilt from Paths(Resources) and
            ' File_DestinationName_1, matching the file Init copied and opened.
            oReadyState = My.Component.PreTest.GetPresentation(Me.Resources, oPresentation, Path.GetFullPath(Path.Combine(Me.Paths(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.IsPresentationActive(Me.Resources, oPresentation)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.TagOk(Me.Resources, oPresentation)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.SlidesOk(Me.Resources, oPresentation, 5)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

        Catch exep As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim appexep As New Common.Exceptions.WindowsApplicationException( _
            "Une erreur est survenue durant la phase de pré-test de la classe : " & _
            Me.GetType.ToString, ex)
            appexep.ErrorNumber = enuExceptionNumber.AU2x4115_PreTest_Error
            TraceError("Error : " & appexep.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw appexep
        Finally
            oPresentation = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        ' Reached only when all five checks returned Ok.
        Return MyBase.PreTest()
    End Function
#End Region

#Region "TEST - Test"

    ''' <summary>
    ''' Réaliser le test de la remédiation.
    ''' </summary>
    ''' <returns>
    ''' <see cref="Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState">AssignedUnit.ReadyState</see>
    ''' </returns>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        ' The Result is created before the Try, so the caller's reference is set even if a later
        ' step throws.
        result = New Interfaces.AssignedUnit.Result
        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation
        ' Grades the active presentation, not the one PreTest located. This read sits outside the
        ' Try, so a failure here is not wrapped with the Test error number.
        oPresentation = My.Component.ApplicationManager.Application.ActivePresentation
        Try
            ' Checks run in order and the first failure picks the message: structure (E),
            ' paragraph count (G), more than one word in paragraph 4 (E), paragraph 4 still equal
            ' to Var_BlueWord (C), paragraph 4 not equal to Var_Synonym (F).
            If Not ShapesOK(oPresentation) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_E")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState( _
                Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Any change in paragraph count fails. For example, if 5 was recorded in InitComplete
            ' and the user split a line so there are now 6, the result is score 0 with
            ' Html_Response_G.
            If oPresentation.Slides(2).Shapes(2).TextFrame.TextRange.Paragraphs.Count <> iNbPar Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_G")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_G")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState( _
                Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Paragraph 4 must hold a single word; two or more words give Html_Response_E.
            If oPresentation.Slides(2).Shapes(2).TextFrame.TextRange.Paragraphs(4).Words.Count > 1 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_E")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState( _
                Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Spaces are stripped before the compare, and vbCr is appended so the expected text
            ' matches a paragraph ending with its carriage-return mark. A match means the original
            ' word is still there, giving Html_Response_C.
            If oPresentation.Slides(2).Shapes(2).TextFrame.TextRange.Paragraphs(4).Text.Replace(" ", "") = Me.Resources.GetStringValue("Var_BlueWord") & vbCr Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState( _
                Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Case-insensitive, but spaces are not stripped here. For example, "Word" matches a
            ' synonym stored as "word", while a trailing space after the word fails and gives
            ' Html_Response_F.
            If Not oPresentation.Slides(2).Shapes(2).TextFrame.TextRange.Paragraphs(4).Text.ToLower = (Me.Resources.GetStringValue("Var_Synonym") & vbCr).ToLower Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_F")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_F")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState( _
                Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' A score of 100 is reached only when every check above has passed. Each failed
            ' check returns Ok with a score of 0; an error state comes only from an
            ' exception.
            result.Score = 100
            ' The only path to 100.
            result.Message = Me.Resources.HtmlWellDone

        Catch exep As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch ex As Exception
            Dim appexep As New Common.Exceptions.WindowsApplicationException( _
            "Une erreur est survenue durant la phase du test de la classe : " & _
            Me.GetType.ToString, ex)
            appexep.ErrorNumber = enuExceptionNumber.AU2x4115_Test_Error

            TraceError("Error : " & appexep.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw appexep
        Finally
            oPresentation = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Ok is returned both on success and for every graded failure; base Test is never called
        ' from this method.
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function
#End Region

#Region "TESTCOMPLETE - Fin du test"
    ''' <summary>
    ''' Réaliser la fin de test de la remédiation.
    ''' </summary>
    ''' <returns>
    ''' <see cref="Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState">AssignedUnit.ReadyState</see>
    ''' </returns>
    Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try

            Dim oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
            ' Its state decides whether cleanup goes ahead. Any non-Ok state skips every restore
            ' step below.
            oReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' On None, all files in the working folders are closed. If that close
                ' succeeds, None is still returned below, and the restore steps that
                ' follow are skipped.
                If oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim oReadyStateClose As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
                    If oReadyStateClose.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oReadyStateClose
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            ' Restores in reverse of the save order: presentation settings first, application
            ' settings only after the working and other files are closed.
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            ' A non-Ok result here stops the method before the application parameters are
            ' restored.
            oReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            ' ferme application si aucune présentation n'est ouverte de façon visible
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            ' Runs only after every earlier step returned Ok.
            My.Component.TestComplete.QuitAppForHiddenPresentation()

        Catch exep As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception
            Dim appexep As New Common.Exceptions.WindowsApplicationException( _
            "Une erreur est survenue durant la phase du testcomplete de la classe : " & _
            Me.GetType.ToString, ex)
            appexep.ErrorNumber = enuExceptionNumber.AU2x4115_TestComplete_Error
            TraceError("Error : " & appexep.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw appexep
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region

#End Region


#Region "Fonctions du point"


    ''' <summary>
    ''' Returns True only when slide 2 has exactly two shapes, each carrying its numbered tag and
    ''' each having a text frame. For example, a third shape added by the user makes the count 3 and
    ''' returns False without checking any tags.
    ''' </summary>
    Private Function ShapesOK(ByVal oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation) As Boolean
        Dim iCpt As Integer
        Dim oTag As New Tools.Tag
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "ShapesOK")
        Try
            If oPresentation.Slides(2).Shapes.Count <> 2 Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "ShapesOK", "False")
                Return False
            End If
            For iCpt = 1 To oPresentation.Slides(2).Shapes.Count
                ' Or, not OrElse, so HasTextFrame is evaluated even when the tag check already
                ' failed. Shape 1 must carry JALRALOR1 and shape 2 must carry JALRALOR2.
                If Not oTag.CheckTag(oPresentation.Slides(2).Shapes(iCpt), "JALRALOR" & iCpt) _
                Or oPresentation.Slides(2).Shapes(iCpt).HasTextFrame = Microsoft.Office.Core.MsoTriState.msoFalse Then
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "ShapesOK", "False")
                    Return False
                End If
            Next iCpt

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "ShapesOK", "True")
            Return True

        Catch exep As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "ShapesOK")
            Throw

        Catch ex As Exception
            Dim appexep As New Common.Exceptions.WindowsApplicationException( _
            "Une erreur est survenue durant la vérification de la fonction ShapesOK du point :" & _
            Me.GetType.ToString, ex)
            ' Unexpected errors get the ShapesOK number. Test then rethrows the wrapped exception
            ' unchanged, so this number reaches the caller rather than the Test number.
            appexep.ErrorNumber = enuExceptionNumber.AU2x4115_ShapesOK_Error
            TraceError("Error : " & appexep.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "ShapesOK")
            Throw appexep
        Finally
            ' Runs after every return and throw, dropping the Tag helper reference.
            oTag = Nothing
        End Try
    End Function
#End Region


End Class
