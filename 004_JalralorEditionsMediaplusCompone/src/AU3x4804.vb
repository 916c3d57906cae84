' Checks a Word exercise in which the first section's primary header must show a set text, aligned
' right, and the second section's header must be empty. The framework's stages run here in turn:
' PreInit checks that Word is installed and saves the user's application settings; Init copies the
' exercise file and templates and opens the working document; PreTest rejects a document missing
' the expected title, bookmark or sections; Test scores the header 0 or 100 with a message;
' TestComplete restores the saved settings, closes the files and clears the working folders. The
' settings saved in PreInit are held in pioUserParameters until TestComplete restores them.
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Core
Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools

Partial Friend Class AU3x4804
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

    ''' <summary>
    ''' Error numbers set on the WindowsApplicationException that each method builds when it wraps
    ''' an unexpected exception; a WindowsApplicationException raised lower down is rethrown
    ''' unchanged and keeps its own number.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU3x4804_PreInit_Error = 2022103
        AU3x4804_Init_Error = 2022104
        AU3x4804_InitComplete_Error = 2022105
        AU3x4804_PreTest_Error = 2022106
        AU3x4804_Test_Error = 2022107
        AU3x4804_TestComplete_Error = 2022108
        AU3x4804_BuildingBlockOK_Error = 2022109
        AU3x4804_ContentHeaderOK_Error = 2022110
        AU3x4804_DeleteSpecialCaracter_Error = 2022111
        AU3x4804_TextObjet_Error = 2022112
        AU3x4804_TitleDocumentOK_Error = 2022113
    End Enum
    ''' <summary>
    ''' Records which kind of object ContentHeaderOK found in the header, so that the text and
    ''' building-block checks in Test can handle it; Aucun means none was found.
    ''' </summary>
    Private Enum TypeObjet
        Aucun
        ContentControl
        Field
        Shape
    End Enum

#Region "Properties"
    ''' <summary>
    ''' Filled in PreInit by SaveParamApplication, passed to SaveParamDocument in Init, and handed
    ''' back to both restore calls in TestComplete, so it must stay set across the whole run.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Dim oGuid As System.Guid
            Return oGuid
        End Get
    End Property

    ''' <summary>
    ''' Casts the base class's pioPaths to the Word Paths type so that SourceFilePath and
    ''' FullTemplatePath can be reached; the setter stores the value without a check.
    ''' </summary>
    Protected Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component.Paths
        Get
            Return CType(pioPaths, Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component.Paths)
        End Get
        Set(ByVal value As Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region "Ovveride"
    ''' <summary>
    ''' Gates on Word being installed and returns that state unchanged if it is not Ok, before
    ''' anything on disk or in the application is touched.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            Dim oReadyState As ReadyState

            'Test Existence office
            oReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            If Not oReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                'on sort de la fonction si oReadyState <> 1 si non on continue le traitement
                Return oReadyState
            End If

            ' Empties the template working folder so that Init's copy starts from an empty folder.
            FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))

            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)
            ' Must run before Init and TestComplete, which read the parameters saved here.
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)


        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim oEx As Exceptions.WindowsApplicationException
            oEx = New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU3x4804_PreInit_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw oEx
        Finally
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base PreInit result is returned only when every step above succeeded.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Copies the one named exercise file into the working folder, copies the template folder,
    ''' opens the copied file in Word and maximises its window, then saves the document settings.
    ''' </summary>
    Public Overrides Function Init() As ReadyState

        Dim oFileInfos As FileInfos
        Dim oFolderInfos As FolderInfos
        Dim oFolderInfosTemplate As FolderInfos
        Dim oDocument As Microsoft.Office.Interop.Word.Document = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try
            Dim obj As Object
            'copie source
            oFolderInfos = New FolderInfos
            oFolderInfos.SourceFolder = Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Paths(Resources)
            ' The destination name given here is also the name used later to open the file and, in
            ' PreTest, to find it again.
            oFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), _
                                       Resources.GetStringValue("File_DestinationName_1"))

            oFolderInfos.FileInfosList.Add(oFileInfos)
            FileSystem.FileCopy(oFolderInfos)

            'Copie template
            oFolderInfosTemplate = New FolderInfos
            oFolderInfosTemplate.SourceFolder = Paths.SourceFilePath
            oFolderInfosTemplate.DestinationFolder = Paths.FullTemplatePath(Resources)

            ' The template FolderInfos is given no file list, unlike the source copy above.
            FileSystem.FileCopy(oFolderInfosTemplate)

            'ouverture du document
            With My.Component.ApplicationManager.Application.Documents
                ' Builds an absolute path from the working folder and the destination name, so
                ' that Open gets a full file name.
                obj = System.IO.Path.GetFullPath(System.IO.Path.Combine(oFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1")))
                oDocument = .Open(FileName:=obj)
                'mise du document actif 
                oDocument.Activate()
                If Not oDocument Is Nothing Then
                    My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMaximize
                End If
            End With

            ' Document settings are saved into the same parameters object that TestComplete later
            ' restores from.
            My.Component.Init.SaveParamDocument(pioUserParameters)
            My.Component.Init.FinalTasks(Resources, Paths)

        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim oEx As Exceptions.WindowsApplicationException
            oEx = New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU3x4804_Init_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw oEx
        Finally
            oFolderInfos = Nothing
            oFileInfos = Nothing
            oFolderInfosTemplate = Nothing
            oDocument = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Saves the active document when one is open; with no documents open it skips the save and
    ''' goes on to the base call.
    ''' </summary>
    Public Overrides Function InitComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            If My.Component.ApplicationManager.Application.Documents.Count > 0 Then
                'sauvegarde du document de travail
                CType(My.Component.ApplicationManager.Application.ActiveDocument, Microsoft.Office.Interop.Word._Document).Save()
            End If
        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim oEx As Exceptions.WindowsApplicationException
            oEx = New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU3x4804_InitComplete_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw oEx
        Finally
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Runs the gates in order and returns the first state that is not Ok: common tasks, the
    ''' working document found at its copied path, that document active, its title, the bookmark,
    ''' then the section count.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Dim oReadyState As ReadyState
        Dim sBookmarks() As String
        Dim oDocument As Microsoft.Office.Interop.Word.Document = Nothing

        Try

            'common Tasks
            oReadyState = My.Component.PreTest.CommonTasks(Resources)
            If Not oReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                'on sort de la fonction si oReadyState <> 1 si non on continue le traitement
                Return oReadyState
            End If

            My.Component.ApplicationManager.Activate()

            ' Looks the working document up by the same full path that Init opened, and fills
            ' oDocument for the checks below.
            oReadyState = My.Component.PreTest.GetDocument(Resources, oDocument, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If Not oReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                'on sort de la fonction si oReadyState <> 1 si non on continue le traitement
                Return oReadyState
            End If

            ' vérification de l'activation  du document de travail
            oReadyState = My.Component.PreTest.IsDocumentActive(Resources, oDocument)
            If Not oReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                'on sort de la fonction si oReadyState <> 1 si non on continue le traitement
                Return oReadyState
            End If

            'vérifications spécifiques à l'exercice
            'Vérification du titre contenu dans le document de réponse
            oReadyState = TitleDocumentOK(Resources, oDocument)
            If Not oReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                'on sort de la fonction si oReadyState <> 1 si non on continue le traitement
                Return oReadyState
            End If

            'recuperation des signets
            ReDim sBookmarks(0)
            ' A single required bookmark is checked, so the array is sized to one element.
            sBookmarks(0) = "e01"

            'vérification de la présence des signets 
            oReadyState = My.Component.PreTest.IsBookmarkOK(Resources, oDocument, sBookmarks)
            If Not oReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                'on sort de la fonction si oReadyState <> 1 si non on continue le traitement
                Return oReadyState
            End If

            ' verification du nombre de section
            oReadyState = My.Component.PreTest.CountSectionOk(Resources, oDocument, 2)
            ' Test reads Sections(2), so the document's section count is checked against 2 here
            ' before grading starts.
            If Not oReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                'on sort de la fonction si oReadyState <> 1 si non on continue le traitement
                Return oReadyState
            End If

        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim oEx As Exceptions.WindowsApplicationException
            oEx = New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU3x4804_PreTest_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw oEx
        Finally
            oDocument = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Grades the header and always returns Ok unless an exception escapes; the grade goes into
    ''' result as a score of 0 or 100 with a message. The checks run in a fixed order, and the first
    ''' one that fails sets the message, so their order decides which message a student sees.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As ReadyState

        Dim oDocument As Microsoft.Office.Interop.Word.Document = Nothing
        Dim oHeader As Microsoft.Office.Interop.Word.HeaderFooter = Nothing
        Dim oObjet As TypeObjet = TypeObjet.Aucun
        Dim oParagraph As Microsoft.Office.Interop.Word.Paragraph = Nothing
        Dim oRangeObjet As Microsoft.Office.Interop.Word.Range = Nothing
        oParagraph = Nothing
        Dim sTexteObjet As String
        Dim sDescription As String = ""
        Dim iIndex As Integer = 1

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        result = New Interfaces.AssignedUnit.Result
        ' The active document is graded, which is why PreTest checks that the working document is
        ' the active one.
        oDocument = My.Component.ApplicationManager.Application.ActiveDocument

        ' The first check rejects only a document whose sections disagree on a different
        ' first-page header, because Word then reports wdUndefined; a uniform True or False
        ' passes.
        Try
            'Vérification de la parité des entetes
            'On vérifie d'abord que les entetes ou pieds de pages paires ne sont pas différents des impares (idem pour la première page)
            If oDocument.PageSetup.DifferentFirstPageHeaderFooter = Microsoft.Office.Interop.Word.WdConstants.wdUndefined Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Separate odd and even page headers fail with message F.
            If oDocument.PageSetup.OddAndEvenPagesHeaderFooter = MsoTriState.msoTrue Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_F")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_F")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If


            'vérification sur le contenu de l'entete

            oHeader = oDocument.Sections(1).Headers(Microsoft.Office.Interop.Word.WdHeaderFooterIndex.wdHeaderFooterPrimary)
            'vérification sur le contenu de l'entete
            If Not ContentHeaderOK(oHeader, oObjet) Then
                ' Reached when the primary header of section 1 holds more than one field, content
                ' control or shape, or more than one of these kinds taken together.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'recuperation du texte de l'entete
            sDescription = DeleteSpecialCaracter(oHeader.Range.Text.Trim)

            'recherche du numero du paragraphe contenant le texte présent dans l'entete
            For i As Integer = 1 To oHeader.Range.Paragraphs.Count

                ' Keeps the last paragraph whose text contains the header text, with 1 when none
                ' match; an empty header text matches every paragraph, so the last one is kept.
                If oHeader.Range.Paragraphs(i).Range.Text.IndexOf(sDescription) <> -1 Then
                    iIndex = i
                End If
            Next

            ' oRangeObjet is tested for Nothing below, and whether it is set decides both the
            ' building-block check and which paragraph's alignment is read.
            sTexteObjet = TextObjet(oHeader, oObjet, oRangeObjet)

            ' Control characters are stripped only from non-empty object text.
            If Not sTexteObjet = "" Then
                sTexteObjet = DeleteSpecialCaracter(sTexteObjet)
            End If

            ' Fails with message A only when both the header text and the object text are empty
            ' after cleaning.
            If (sDescription & sTexteObjet) = "" Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' The building-block check runs only when an object range was found; a header of plain
            ' text skips it.
            If Not oRangeObjet Is Nothing AndAlso Not BuildingBlockOK(oObjet, sDescription, oRangeObjet) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If


            ' The comparison ignores case, so "Rapport" and "RAPPORT" both match an expected value
            ' of "rapport".
            If Not sDescription.ToLower = Resources.GetStringValue("Var_TextHeader").ToLower Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'Vérification de l'alignement à droite
            If oRangeObjet Is Nothing Then
                ' Plain text is checked through the paragraph found by the loop above; an object
                ' is checked through the first paragraph of its own range.
                oParagraph = oHeader.Range.Paragraphs(iIndex)
            Else
                oParagraph = oRangeObjet.Paragraphs(1)
            End If

            ' Any alignment other than right, including justified or centred, fails with message
            ' B.
            If Not oParagraph.Alignment = Microsoft.Office.Interop.Word.WdParagraphAlignment.wdAlignParagraphRight Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'vérification qu'il n'appraisse pas sur les autres pages
            If Not oDocument.Sections(2).Headers((Microsoft.Office.Interop.Word.WdHeaderFooterIndex.wdHeaderFooterPrimary)).Range.Text.Trim = "" Then
                ' Section 2's primary header must be blank after Trim, so the text does not show
                ' on the later pages; otherwise message C is given.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Only reached when every check above passed.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim oEx As Exceptions.WindowsApplicationException
            oEx = New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU3x4804_Test_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw oEx
        Finally
            oDocument = Nothing
            oHeader = Nothing
            oParagraph = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Runs common tasks, then restores the document settings, closes the working file and the
    ''' other files, restores the application settings and closes everything in the working folders,
    ''' stopping at the first state that is not Ok.
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            'Common Tasks
            Dim oReadyState As ReadyState
            oReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If Not oReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then
                ' When common tasks return None, the working folders are still cleared; a failure
                ' there is returned in place of the None state, while success still returns None.
                If oReadyState.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim oState As ReadyState
                    oState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If Not oState.ReadyState = ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                'on sort de la fonction si oReadyState <> 1 si non on continue le traitement
                Return oReadyState
            End If

            'restaure les paramétres document généraux
            My.Component.TestComplete.RestoreParamDocument(pioUserParameters)

            'fermeture du fichier de résultat
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            'fermeture des fichiers 
            oReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' Document settings have already been restored and the working file closed at this
            ' point, so stopping here leaves the application settings as they are.
            If Not oReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                'on sort de la fonction si oReadyState <> 1 si non on continue le traitement
                Return oReadyState
            End If

            'restaure les paramétres application
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            'supression du répertoire de travail
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            ' Runs last, after both restore calls, so the files in both the working folder and the
            ' template folder can be closed.
            If Not oReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim oEx As Exceptions.WindowsApplicationException
            oEx = New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU3x4804_TestComplete_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw oEx
        Finally
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function
#End Region

#Region "Procedures Privées"
    ''' <summary>
    ''' Allows at most one object in the header: more than one field, content control or shape
    ''' fails, and so does having two of these kinds at once. oObjet holds the last kind found,
    ''' Shape over ContentControl over Field, and stays as given when nothing is found. For example,
    ''' one content control and one shape give a count of 2 and False.
    ''' </summary>
    Private Function ContentHeaderOK(ByVal oHeader As Microsoft.Office.Interop.Word.HeaderFooter, ByRef oObjet As TypeObjet) As Boolean
        Dim oRangeHeader As Microsoft.Office.Interop.Word.Range = Nothing
        Dim iCount As Integer = 0

        TraceHelp.DebutTrace(Me.GetType.ToString, "ContentHeaderOK")

        Try

            oRangeHeader = oHeader.Range

            ' Fields are counted on the header range, but shapes are read from the header's own
            ' Shapes collection further down.
            If oRangeHeader.Fields.Count > 1 Then
                TraceHelp.FinTrace(Me.GetType.ToString, "ContentHeaderOK", "False")
                Return False
            End If

            If oRangeHeader.Fields.Count = 1 Then

                ' A single field counts as one object unless its code matches Var_CodeField.
                oObjet = TypeObjet.Field
                iCount += 1
                'vérification qu'il ne s'agit pas d'un titre de paragraphe  
                If oRangeHeader.Fields(1).Code.Text = Resources.GetStringValue("Var_CodeField") Then
                    ' A field whose code matches Var_CodeField is not counted, and the object is
                    ' treated as a Shape; a shape found below then counts once, which keeps such a
                    ' header valid.
                    iCount -= 1
                    oObjet = TypeObjet.Shape

                End If
            End If

            If oRangeHeader.ContentControls.Count > 1 Then
                TraceHelp.FinTrace(Me.GetType.ToString, "ContentHeaderOK", "False")
                Return False
            End If

            ' A content control overrides the Field kind set above, but the count still makes the
            ' pair fail.
            If oRangeHeader.ContentControls.Count = 1 Then
                oObjet = TypeObjet.ContentControl
                iCount += 1
            End If

            If oHeader.Shapes.Count > 1 Then
                TraceHelp.FinTrace(Me.GetType.ToString, "ContentHeaderOK", "False")
                Return False
            End If

            ' A shape overrides any kind set above.
            If oHeader.Shapes.Count = 1 Then
                oObjet = TypeObjet.Shape
                iCount += 1
            End If

            ' One object or none passes.
            If iCount > 1 Then
                TraceHelp.FinTrace(Me.GetType.ToString, "ContentHeaderOK", "False")
                Return False
            End If

            TraceHelp.FinTrace(Me.GetType.ToString, "ContentHeaderOK", "True")
            Return True

        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "ContentHeaderOK")
            Throw
        Catch ex As Exception
            Dim oEx As Exceptions.WindowsApplicationException
            oEx = New Exceptions.WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction ContentHeaderOK du point : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU3x4804_ContentHeaderOK_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "ContentHeaderOK")
            Throw oEx
        Finally
            oRangeHeader = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Removes characters 1 to 31, which covers Word's paragraph mark, tab and field marks;
    ''' "Rapport" followed by a paragraph mark becomes "Rapport", and "A", tab, "B" becomes "AB".
    ''' Character 0 is kept.
    ''' </summary>
    Private Function DeleteSpecialCaracter(ByVal sText As String) As String
        Dim sTextFinal As String = ""
        TraceHelp.DebutTrace(Me.GetType.ToString, "DeleteSpecialCaracter")

        Try

            sTextFinal = sText
            ' Each pass of the loop removes every occurrence of one character.
            For i As Integer = 1 To 31
                sTextFinal = sTextFinal.Replace(Chr(i), "")
            Next

            TraceHelp.FinTrace(Me.GetType.ToString, "DeleteSpecialCaracter", "sTextFinal")
            Return sTextFinal

        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "DeleteSpecialCaracter")
            Throw
        Catch ex As Exception
            Dim oEx As Exceptions.WindowsApplicationException
            oEx = New Exceptions.WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction DeleteSpecialCaracter du point : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU3x4804_DeleteSpecialCaracter_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "DeleteSpecialCaracter")
            Throw oEx
        Finally
        End Try

    End Function

    ''' <summary>
    ''' Compares the object's range text with the text read from the header. A content control
    ''' passes only when both are exactly equal. A shape or no object, with both texts non-empty,
    ''' fails. Otherwise a field range must contain TITLE, a shape holding one field must consist of
    ''' that field alone with TITLE in its code, and any other object text must equal
    ''' Var_TextHeader; when the object text is empty, the header text must equal Var_TextHeader.
    ''' </summary>
    Private Function BuildingBlockOK(ByVal oObjet As TypeObjet, _
                                     ByVal sTextSaisi As String, _
                                     ByVal oRangeObjet As Microsoft.Office.Interop.Word.Range) As Boolean
        Dim bIsField As Boolean
        Dim oRange As Microsoft.Office.Interop.Word.Range
        Dim sText As String = ""

        TraceHelp.DebutTrace(Me.GetType.ToString, "BuildingBlockOK")

        Try

            ' The range text is read once here; the shape branch reads it again once field codes
            ' are shown.
            sText = oRangeObjet.Text

            ' For a content control no cleaning is applied here, so the caller's cleaned text must
            ' equal the raw range text exactly.
            If oObjet = TypeObjet.ContentControl Then

                If Not sTextSaisi = sText Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "BuildingBlockOK", "False")
                    Return False
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "BuildingBlockOK", "True")
                Return True
            ElseIf oObjet <> TypeObjet.Field AndAlso Not sTextSaisi = "" And Not sText = "" Then
                TraceHelp.FinTrace(Me.GetType.ToString, "BuildingBlockOK", "False")
                Return False
            Else
                If Not sText = "" Then
                    If oObjet = TypeObjet.Field Then
                        ' The search ignores case, so "Title" and "title" both pass.
                        If oRangeObjet.Text.ToUpper.IndexOf("TITLE") = -1 Then
                            TraceHelp.FinTrace(Me.GetType.ToString, "BuildingBlockOK", "False")
                            Return False
                        End If
                    ElseIf oObjet = TypeObjet.Shape And oRangeObjet.Fields.Count = 1 Then

                        ' The view's current field-code setting is kept so that it can be put back
                        ' right after the text is read.
                        bIsField = My.Component.ApplicationManager.Application.ActiveWindow.View.ShowFieldCodes

                        My.Component.ApplicationManager.Application.ActiveWindow.View.ShowFieldCodes = True

                        sText = oRangeObjet.Text
                        oRange = oRangeObjet.Fields(1).Code

                        My.Component.ApplicationManager.Application.ActiveWindow.View.ShowFieldCodes = bIsField
                        ' Chr(19) and Chr(21) are Word's field begin and end marks and Chr(13) is
                        ' the paragraph mark, so with codes shown the range must hold exactly that
                        ' one field and a paragraph end; any other text in the range fails.
                        If sText <> Chr(19) & oRange.Text & Chr(21) & Chr(13) Then
                            TraceHelp.FinTrace(Me.GetType.ToString, "BuildingBlockOK", "False")
                            Return False
                        End If

                        ' The field code text, read with codes shown, must contain TITLE in any
                        ' case.
                        If Not sText.ToUpper.IndexOf("TITLE") <> -1 Then
                            TraceHelp.FinTrace(Me.GetType.ToString, "BuildingBlockOK", "False")
                            Return False
                        End If
                    Else
                        ' Reached for a shape without exactly one field; both sides are trimmed
                        ' and lowercased before comparing.
                        If Not sText.Trim.ToLower = Resources.GetStringValue("Var_TextHeader").Trim.ToLower Then
                            TraceHelp.FinTrace(Me.GetType.ToString, "BuildingBlockOK", "False")
                            Return False
                        End If
                    End If
                Else
                    ' With no object text, the header text itself must match the expected value,
                    ' ignoring case and surrounding spaces.
                    If Not sTextSaisi.Trim.ToLower = Resources.GetStringValue("Var_TextHeader").Trim.ToLower Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "BuildingBlockOK", "False")
                        Return False
                    End If
                End If
            End If

            ' Every branch that does not return False ends here with True.
            TraceHelp.FinTrace(Me.GetType.ToString, "BuildingBlockOK", "True")
            Return True

        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "BuildingBlockOK")
            Throw
        Catch ex As Exception
            Dim oEx As Exceptions.WindowsApplicationException
            oEx = New Exceptions.WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction BuildingBlockOK du point : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU3x4804_BuildingBlockOK_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "BuildingBlockOK")
            Throw oEx
        Finally
        End Try

    End Function
#End Region

End Class
