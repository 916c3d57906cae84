' Grades a Word mail-merge labels exercise as one assigned unit by overriding the base manager's
' lifecycle steps: PreInit, Init, InitComplete, PreTest, Test and TestComplete. PreInit saves the
' user's Word settings into pioUserParameters, which later steps reuse: Init adds the document
' settings to it, and TestComplete restores both from it. Init copies two resource-named files
' into the working folder and opens the first one. InitComplete then makes that document a labels
' main document whose data source is the second file. PreTest and testTables check the document's
' shape before Test scores its merge fields, and each step wraps unexpected errors in a
' WindowsApplicationException that carries a number from enuExceptionNumber.
Imports Microsoft.Office.Interop.Word
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports System.IO
Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Common.Exceptions
''' <summary>
''' Each override calls DebutTrace on entry and FinTrace on every exit path, including early returns
''' and rethrows, so any new exit path needs its own FinTrace call.
''' </summary>
Friend Class AU3x4715
    Inherits V1.AssignedUnit.Manager

#Region "Déclaration des variables"

#Region "Objets Office"


#End Region

#Region "Variables utilisateur"

    ''' <summary>
    ''' Holds the Word settings captured by SaveParamApplication in PreInit. Init passes it to
    ''' SaveParamDocument, and TestComplete restores from it. It stays Nothing if PreInit returned
    ''' before the save.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

#End Region

#Region "Variables transversales"
    'variable Paths encapsulées dans une propriété Paths dans la région "Propriétés"
#End Region

#End Region

#Region "Méthodes"


#Region "Méthodes Masquées"


#End Region
#Region "Méthodes partagées"

#End Region

#End Region

#Region "Propriétés"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return System.Guid.Empty
        End Get
    End Property
    ''' <summary>
    ''' Wraps the pioPaths field. Paths(Me.Resources) in Init and Paths.Item(Me.Resources) elsewhere
    ''' serve as the working folder, and FullTemplatePath serves as the template folder.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return Me.pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property
#End Region

#Region "Méthodes de la classe AssignedUnit"

    ''' <summary>
    ''' Returns the installation check's state unchanged when it is not Ok. Otherwise it prepares
    ''' the folders and settings, then defers to MyBase.PreInit for the final state.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            'Verifier que l'application cible n'est pas ouverte
            Dim oReadyState As AssignedUnit.ReadyState = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            ' A non-Ok state stops PreInit before the template folder is emptied, so a failed
            ' check leaves the files and the Word settings untouched.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If

            'Vider le répertoire de template
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Me.Paths.FullTemplatePath(Me.Resources))

            'effectue le traitement général de pré-initialisation
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)

            'Sauvegarde des paramétres word
            Me.pioUserParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

        Catch appExcept As WindowsApplicationException
            ' A WindowsApplicationException raised by the helpers is rethrown as is and keeps its
            ' own ErrorNumber. Only other exceptions are wrapped below.
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch excep As Exception
            Dim AppExcept2 As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, excep)
            ' This is 2021945, the first value of the enumeration.
            AppExcept2.ErrorNumber = enuExceptionNumber.AU3x4715_PreInit_Error
            Trace.TraceError("Error : " & AppExcept2.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw AppExcept2
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base implementation is reached only after pioUserParameters has been filled.
        Return MyBase.PreInit
    End Function

    ''' <summary>
    ''' Copies the exercise files, opens the working copy of file 1 in Word and records its
    ''' settings. File 1 is the document that PreTest later looks up by path in the same folder.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        Dim oDocument As Document = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim FileInfo As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim DestFileCopy As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim SourceFileCopy As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos

        Try
            'Copier tous les fichiers necessaires dans their respective folders
            DestFileCopy = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos

            DestFileCopy.SourceFolder = Me.Paths.SourceFilePath
            DestFileCopy.DestinationFolder = Me.Paths(Me.Resources)

            ' Each FileInfos pairs a source name with a destination name. File_DestinationName_2
            ' is the file that InitComplete binds as the merge data source.
            FileInfo = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            DestFileCopy.FileInfosList.Add(FileInfo)
            FileInfo = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_2"), Me.Resources.GetStringValue("File_DestinationName_2"))
            DestFileCopy.FileInfosList.Add(FileInfo)

            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(DestFileCopy)

            'faire une copy du fichier dans la clientpath folder
            SourceFileCopy = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            ' This second copy lists no FileInfos, so FileCopy alone decides what goes into the
            ' template folder. PreInit emptied that folder beforehand.
            SourceFileCopy.SourceFolder = Me.Paths.SourceFilePath
            SourceFileCopy.DestinationFolder = Me.Paths.FullTemplatePath(Me.Resources)
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(SourceFileCopy)

            'ouvrir  le fichier Word dans le répertoire 
            oDocument = My.Component.ApplicationManager.Application.Documents.Open(Path.GetFullPath(Path.Combine(DestFileCopy.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))))
            ' The file is opened by full path from the working folder and activated, so that
            ' ActiveWindow here and ActiveDocument in InitComplete refer to it.
            oDocument.Activate()

            'Maximisation de la fenêtre
            If Not (oDocument Is Nothing) Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = WdWindowState.wdWindowStateMaximize
            End If

            'sauvegarde des paramétres de word
            My.Component.Init.SaveParamDocument(Me.pioUserParameters)

            'traitements communs
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths)

        Catch appexcept As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch excep As Exception
            Dim AppExcept2 As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, excep)
            AppExcept2.ErrorNumber = enuExceptionNumber.AU3x4715_Init_Error
            Trace.TraceError("Error : " & AppExcept2.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw AppExcept2
        Finally
            ' Only local references are cleared. The document stays open in Word for the later
            ' steps.
            DestFileCopy = Nothing
            FileInfo = Nothing
            SourceFileCopy = Nothing
            oDocument = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function

    ''' <summary>
    ''' Acts on whichever document is active, which should be the one Init opened. It does nothing
    ''' when Word has no open document.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            If My.Component.ApplicationManager.Application.Documents.Count > 0 Then

                My.Component.ApplicationManager.Application.ActiveDocument.Content.Fields.Update()
                ' Sets the same main document type that Test checks first, so the user starts from
                ' a labels document.
                My.Component.ApplicationManager.Application.ActiveDocument.MailMerge.MainDocumentType = WdMailMergeMainDocType.wdMailingLabels
                ' Binds the working copy of File_DestinationName_2 as the data source and then
                ' saves, so the document on disk is already a merge main document.
                My.Component.ApplicationManager.Application.ActiveDocument.MailMerge.OpenDataSource(Path.GetFullPath(Path.Combine(Me.Paths.Item(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_2"))))
                My.Component.ApplicationManager.Application.ActiveDocument.Save()
            End If

        Catch appexcept As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch excep As Exception
            Dim AppExcept2 As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, excep)
            AppExcept2.ErrorNumber = enuExceptionNumber.AU3x4715_InitComplete_Error
            Trace.TraceError("Error : " & AppExcept2.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw AppExcept2
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

    ''' <summary>
    ''' Runs its checks in sequence and returns the first non-Ok state unchanged, so each later
    ''' check runs only on a document that passed the earlier ones. oDocument goes to GetDocument
    ''' first and then to each later check.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        Dim eReadyState As ReadyState
        Dim oDocument As Document = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            eReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If eReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return eReadyState
            End If

            My.Component.ApplicationManager.Activate()

            eReadyState = My.Component.PreTest.GetDocument(Me.Resources, oDocument, Path.GetFullPath(Path.Combine(Me.Paths.Item(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
            If eReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return eReadyState
            End If

            eReadyState = My.Component.PreTest.IsDocumentActive(Me.Resources, oDocument)
            If eReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return eReadyState
            End If

            'test si le bookmark existe
            Dim sBookMarksName() As String = {"e01"}
            ' Only the bookmark named e01 is required.
            eReadyState = My.Component.PreTest.IsBookmarkOK(Me.Resources, oDocument, sBookMarksName)
            If eReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return eReadyState
            End If

            'test si la fusion est faites
            eReadyState = My.Component.PreTest.isMergedDocument(Me.Resources, oDocument)
            If eReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return eReadyState
            End If

            'test si les tables existent
            eReadyState = testTables(oDocument)
            ' testTables runs last, so its table-shape warning appears only once the bookmark and
            ' merge checks have passed.
            If eReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return eReadyState
            End If

        Catch appExcep As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch excep As Exception
            Dim appexcep2 As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, excep)
            appexcep2.ErrorNumber = enuExceptionNumber.AU3x4715_PreTest_Error
            Trace.TraceError("Error : " & appexcep2.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw appexcep2
        Finally
            oDocument = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest

    End Function

    ''' <summary>
    ''' Sets Score to 100 only when every check passes; otherwise Score is 0 with the message of the
    ''' first failing check, A to D. Every graded outcome, pass or fail, returns an Ok state, and
    ''' the verdict travels in result.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        Dim bShowFieldCodes As Boolean
        Dim nNumberView As Int32
        Dim printOn As Boolean = False
        Dim oDocument As Document = Nothing
        Dim fld As Field = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
        ' Read before the Try so that the Finally can restore the view settings on it. It is the
        ' active document, not the one PreTest located by path.
        oDocument = My.Component.ApplicationManager.Application.ActiveDocument

        Try
            ' Both view settings are read first so the Finally, which also runs on each early
            ' Return, can put them back.
            bShowFieldCodes = My.Component.ApplicationManager.Application.ActiveWindow.View.ShowFieldCodes
            nNumberView = oDocument.MailMerge.ViewMailMergeFieldCodes

            If oDocument.MailMerge.MainDocumentType <> WdMailMergeMainDocType.wdMailingLabels Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            ElseIf oDocument.Tables(1).Range.Cells(1).Range.Paragraphs.Count > 5 Then
                ' Tables(1) is indexed without a count check because testTables has already
                ' required exactly one table. testTables needs at least 5 paragraphs in the first
                ' cell, and more than 5 fails here. So exactly 5 passes both checks, while 6
                ' passes testTables but gets B.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            Else

                ' With field codes hidden and merge field codes shown, Word renders each merge
                ' field as its name between « and » (Chr(171) and Chr(187)). That rendered text is
                ' what the paragraph checks below match.
                My.Component.ApplicationManager.Application.ActiveWindow.View.ShowFieldCodes = False
                oDocument.MailMerge.ViewMailMergeFieldCodes = True

                ' The match ignores case because both the paragraph text and Var_Field are
                ' lowercased before comparing.
                If Not oDocument.Paragraphs(4).Range.Text.ToLower.Contains(Chr(171) & Me.Resources.GetStringValue("Var_Field").ToLower() & Chr(187)) Then

                    result.Score = 0
                    result.Message = Me.Resources.GetStringValue("Html_Response_C")
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

                ElseIf oDocument.Paragraphs(4).Range.Fields.Count = 0 Then

                    ' The marker text can be present with no real field behind it, for example if
                    ' typed by hand. That case also gets C.
                    result.Score = 0
                    result.Message = Me.Resources.GetStringValue("Html_Response_C")
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                Else

                    ' Accepts the field name either bare or in quotes after mergefield. For
                    ' example, with Var_Field = Nom, a code " MERGEFIELD Nom " lowercases to
                    ' contain "mergefield nom". One match is enough, so the loop exits at the
                    ' first one.
                    For Each fld In oDocument.Paragraphs(4).Range.Fields
                        If fld.Code.Text.ToLower().Contains("mergefield " + Me.Resources.GetStringValue("Var_Field").ToLower()) Or _
                           fld.Code.Text.ToLower().Contains("mergefield """ + Me.Resources.GetStringValue("Var_Field").ToLower() & """") Then
                            printOn = True
                            Exit For
                        End If
                    Next

                    If Not printOn Then

                        result.Score = 0
                        result.Message = Me.Resources.GetStringValue("Html_Response_C")
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                    End If


                    ' ligne takes the values 4, 10 and 16, so paragraph 4 is checked again along
                    ' with the paragraphs six and twelve further on. Any missing marker gives D. A
                    ' document with fewer than 16 paragraphs raises an error here, which the
                    ' handler below rethrows as AU3x4715_Test_Error.
                    For ligne As Int32 = 4 To 16 Step 6
                        If Not oDocument.Paragraphs(ligne).Range.Text.ToLower.Contains(Chr(171) & Me.Resources.GetStringValue("Var_Field").ToLower() & Chr(187)) Then
                            result.Score = 0
                            result.Message = Me.Resources.GetStringValue("Html_Response_D")
                            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                            Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                        End If
                    Next

                    ' Reached only after all the checks above pass. Control then falls through the
                    ' Finally to the Ok return.
                    result.Score = 100
                    result.Message = Me.Resources.HtmlWellDone


                End If

            End If

        Catch excepAppli As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch excep As Exception
            Dim excepAppli2 As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, excep)
            ' This is 2021949, the fifth value of the enumeration.
            excepAppli2.ErrorNumber = enuExceptionNumber.AU3x4715_Test_Error
            Trace.TraceError("Error : " & excepAppli2.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw excepAppli2
        Finally
            ' Puts back the values read at the start, undoing the view toggles made for the marker
            ' checks, whether Test returned or threw.
            My.Component.ApplicationManager.Application.ActiveWindow.View.ShowFieldCodes = bShowFieldCodes
            oDocument.MailMerge.ViewMailMergeFieldCodes = nNumberView
            oDocument = Nothing
            fld = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Cleans up in a fixed order: document settings restored, new files closed, working file 1
    ''' closed, other files closed, application settings restored, then files in the working and
    ''' template folders closed. A non-Ok state from CommonTasks skips all of that. Only when that
    ''' state is None are the folder files still closed, and a non-Ok close result then replaces the
    ''' returned state.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        Dim eReadyState As ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            'effectue le traitement général de fin de test
            eReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If eReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                'fermer les documents ouverts dans le répertoire de template et dans le répertoire de travail
                If eReadyState.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim eCloseReadyState As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.Item(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
                    If eCloseReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return eCloseReadyState
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return eReadyState
            End If

            'restaure les paramètres de word
            My.Component.TestComplete.RestoreParamDocument(Me.pioUserParameters)

            'fermer les nouveaux fichiers ouverts
            My.Component.TestComplete.CloseNewFiles()

            'fermer le fichier de travail de l'utilisateur
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            'fermer les autres fichiers de l'utilisateur
            eReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' A non-Ok result here returns before RestoreParamApplication, so the application
            ' settings saved in PreInit are not restored on this path.
            If eReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return eReadyState
            End If

            'restaure les parametres Word de l'utilisateur
            My.Component.TestComplete.RestoreParamApplication(Me.pioUserParameters)

            'fermer les documents ouverts dans le répertoire de template et dans le répertoire de travail
            eReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.Item(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
            ' This is the last step, so its state is returned only when every earlier cleanup step
            ' has already run.
            If eReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return eReadyState
            End If


        Catch appExcep As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch excep As Exception
            Dim appExcep2 As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, excep)
            appExcep2.ErrorNumber = enuExceptionNumber.AU3x4715_TestComplete_Error
            Trace.TraceError("Error : " & appExcep2.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw appExcep2
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete

    End Function
    ''' <summary>
    ''' Checks the expected table layout: exactly one table of 7 rows by 5 columns with 35 cells,
    ''' whose first cell holds at least 5 paragraphs and a Chr(11) manual line break. Any mismatch
    ''' returns SHOWDIALOGANDSTARTAGAIN with a warning MessageBoxContent instead of throwing.
    ''' </summary>
    Private Function testTables(ByVal oDocument As Document) As ReadyState

        Dim mesbox As MessageBoxContent = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "testTables")

        Try
            ' OrElse stops when the table count is not 1, so Tables(1) is never indexed on a
            ' document with no tables. Once one table exists, all the grouped Or terms are
            ' evaluated. 7 rows by 5 columns gives the 35 cells required.
            If oDocument.Tables.Count <> 1 _
            OrElse (oDocument.Tables(1).Rows.Count <> 7 _
            Or oDocument.Tables(1).Columns.Count <> 5 _
            Or oDocument.Tables(1).Range.Cells.Count <> 35 _
            Or oDocument.Tables(1).Range.Cells(1).Range.Paragraphs.Count < 5 _
            Or Not oDocument.Tables(1).Range.Cells(1).Range.Text.Contains(Chr(11))) Then

                mesbox = New MessageBoxContent
                With mesbox
                    .Message = Me.Resources.GetStringValue("General_Message_D")
                    .Title = Me.Resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Warning
                End With
                Trace.TraceInformation("Retour: ShowDialogAndStartAgain")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "testTables", "ShowDialogAndStartAgain")
                ' The warning content travels inside the returned state for the caller to display.
                ' No dialog is shown from this method.
                Return New ReadyState(ReadyState.EnuReadyState.SHOWDIALOGANDSTARTAGAIN, mesbox)

            Else
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "testTables", "Ok")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

        Catch appExcep As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "testTables")
            Throw
        Catch exTest As System.Exception
            Dim exTest2 As WindowsApplicationException
            exTest2 = New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode testTables dans le Pretest de l'AU 715", exTest)
            ' This value, 2022029, is set explicitly rather than following on from 2021950.
            exTest2.ErrorNumber = enuExceptionNumber.AU3x4715_testTables_Error
            Trace.TraceError("Error : " & exTest2.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "testTables")
            Throw exTest2
        End Try

    End Function

#End Region

#Region "Enumerations"

    ''' <summary>
    ''' Values count up from 2021945: Init is 2021946, InitComplete 2021947, PreTest 2021948, Test
    ''' 2021949 and TestComplete 2021950.
    ''' </summary>
    Friend Enum enuExceptionNumber

        AU3x4715_PreInit_Error = 2021945
        AU3x4715_Init_Error
        AU3x4715_InitComplete_Error
        AU3x4715_PreTest_Error
        AU3x4715_Test_Error
        AU3x4715_TestComplete_Error
        AU3x4715_testTables_Error = 2022029
    End Enum
#End Region

End Class
