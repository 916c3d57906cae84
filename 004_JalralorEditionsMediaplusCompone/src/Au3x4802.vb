' Checks that the user has put the Word cursor at a set spot in an exercise document. PreInit
' checks the application and saves the user's settings. Init copies the exercise file into the
' working folder and opens it. InitComplete records the page-relative coordinates of the start of
' page 4, moves the selection back to page 1 and saves. Test compares the selection's page and
' coordinates with the stored ones and scores 0 or 100. TestComplete restores the settings and
' closes the files. The phases share pioUserParameters (set in PreInit) and lPosColumn/lPosLine
' (set in InitComplete), so they depend on being called in this order.
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools

'''ENIGMA_BEGIN_CLASS_COMMENTS
''' Cette mission est destinée à vérifier la définition d'une position de curseur.
'''ENIGMA_END_CLASS_COMMENTS
Friend Class AU3x4802
    Inherits AssignedUnit.Manager

#Region "Déclaration des exceptions"
    ''' <summary>
    ''' One error number per lifecycle phase, set on the wrapping exception only when a phase
    ''' catches an exception that is not already a WindowsApplicationException; rethrown
    ''' WindowsApplicationExceptions keep their own number.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU3x4802_PreInit_Error = 2021738
        AU3x4802_Init_Error = 2021739
        AU3x4802_InitComplete_Error = 2021740
        AU3x4802_PreTest_Error = 2021741
        AU3x4802_Test_Error = 2021742
        AU3x4802_TestComplete_Error = 2021743
    End Enum
#End Region

#Region "Declaration des variables"
    ''' <summary>
    ''' Settings captured by SaveParamApplication in PreInit, then passed to SaveParamDocument in
    ''' Init and to both restore calls in TestComplete; it holds Nothing until PreInit reaches that
    ''' call.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

#End Region

#Region "Membres Hérités"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

#End Region

#Region "Propriétés"

    ''' <summary>
    ''' Besides this plain get/set, the code uses Paths(Resources) as the folder the exercise file
    ''' is copied to and reopened from, and Paths.FullTemplatePath(Resources) as the template folder
    ''' that PreInit empties.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Méthodes"
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        ' Every exit path of each phase, including early returns and both catch blocks, calls
        ' FinTrace exactly once to match this DebutTrace.
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")
        Try
            ' When the installation check is not Ok, the phase returns that state at once, so the
            ' template folder is not emptied and pioUserParameters stays unset.
            Dim Result As AssignedUnit.ReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            If (Result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return Result
            End If

            'On vide le fichier de travail
            Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))

            'on appel une fonction commune aux unités
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            'On sauvegarde les paramètres utilisateur  de l'application
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch ex As Common.Exceptions.WindowsApplicationException
            ' Exceptions already of this type pass up unchanged, keeping their error number and
            ' their place in the log.
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            ' Pas de log car exception levée par une fonction 
            Throw

        Catch ex As Exception
            ' Any other exception is wrapped with the original as its inner exception, logged
            ' once, and tagged with this phase's number.
            Dim pErrApSp As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            pErrApSp.ErrorNumber = enuExceptionNumber.AU3x4802_PreInit_Error
            Trace.TraceError("Error : " & pErrApSp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw pErrApSp
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")

        ' Reached only when every step above succeeded; the base class gives the final readiness.
        Return MyBase.PreInit
    End Function
    ''' <summary>
    ''' Performs two copies from the same source folder, then opens the copied exercise file
    ''' maximized and runs the shared document tasks.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim CurrentDoc As Microsoft.Office.Interop.Word.Document = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")
        ' Je copie 1 fichier Word

        Dim pioFolderInfosFileCopy As Client.Plugin.Base.Component.FolderInfos
        Dim pioFileInfos As Client.Plugin.Base.Component.FileInfos
        Dim pioFolderInfosFolderCopy As Client.Plugin.Base.Component.FolderInfos
        Try

            pioFolderInfosFileCopy = New Client.Plugin.Base.Component.FolderInfos
            pioFolderInfosFileCopy.SourceFolder = Paths.SourceFilePath
            pioFolderInfosFileCopy.DestinationFolder = Paths(Resources)
            ' The source and destination names come from resources, so the copy can be renamed;
            ' File_DestinationName_1 is reused later to reopen the file here, in PreTest and in
            ' nothing else shown.
            pioFileInfos = New Client.Plugin.Base.Component.FileInfos(DirectCast(Resources, V1.ResourceManager).GetStringValue("File_SourceName_1"),
                                                                          DirectCast(Resources, V1.ResourceManager).GetStringValue("File_DestinationName_1"))

            pioFolderInfosFileCopy.FileInfosList.Add(pioFileInfos)
            Client.Plugin.Base.Component.FileSystem.FileCopy(pioFolderInfosFileCopy)

            ' Unlike the first copy, no FileInfos entry is added here; only the source folder and
            ' the template folder are given.
            pioFolderInfosFolderCopy = New Client.Plugin.Base.Component.FolderInfos
            pioFolderInfosFolderCopy.SourceFolder = Paths.SourceFilePath
            pioFolderInfosFolderCopy.DestinationFolder = Paths.FullTemplatePath(Resources)
            Client.Plugin.Base.Component.FileSystem.FileCopy(pioFolderInfosFolderCopy)

            ' J'ouvre le fichier dans lequel je travaille
            With My.Component.ApplicationManager.Application.Documents
                ' Opens the copy in the destination folder, not the source file, and GetFullPath
                ' resolves any relative parts. Activate then makes it the active document, so
                ' later ActiveWindow and Selection calls act on it.
                CurrentDoc = .Open(System.IO.Path.GetFullPath(
                                                    System.IO.Path.Combine(pioFolderInfosFileCopy.DestinationFolder,
                                                                    DirectCast(Resources, V1.ResourceManager).GetStringValue("File_DestinationName_1"))))
                CurrentDoc.Activate()
            End With
            ' Maximizes the window only when Open returned a document.
            If CurrentDoc Is Nothing = False Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMaximize
            End If

            'on appel les fonctions communes à toutes les unités
            My.Component.Init.SaveParamDocument(pioUserParameters)
            My.Component.Init.FinalTasks(Resources, Paths)
        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            ' Pas de log car exception levée par une fonction 
            Throw

        Catch ex As Exception
            Dim pErrApSp As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)

            pErrApSp.ErrorNumber = enuExceptionNumber.AU3x4802_Init_Error
            Trace.TraceError("Error : " & pErrApSp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw pErrApSp
        Finally
            ' Runs on success and on failure alike, dropping the local references to the Word
            ' document and copy descriptors.
            pioFolderInfosFileCopy = Nothing
            pioFileInfos = Nothing
            pioFolderInfosFolderCopy = Nothing
            CurrentDoc = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "Init")

        Return MyBase.Init
    End Function

    ''' <summary>
    ''' Class-level and private because Dim is used. Holds the value Selection.Information returned
    ''' in InitComplete. It stays Nothing if no document was open then, and CInt(Nothing) in Test
    ''' gives 0.
    ''' </summary>
    Dim lPosColumn As Object = Nothing
    Dim lPosLine As Object = Nothing
    ''' <summary>
    ''' Records the target position and resets the cursor. The whole block is skipped when Word has
    ''' no open document.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")

        Try
            ' Si un document est ouvert, je l'enregistre
            If My.Component.ApplicationManager.Application.Documents.Count > 0 Then

                ' récupération du mode d'affichage
                Dim viewType As Microsoft.Office.Interop.Word.WdViewType = My.Component.ApplicationManager.Application.ActiveWindow.View.Type

                ' Passes 4 as the Name argument, with Which and Count omitted, to move the
                ' selection to page 4; the position read next is the target the user must reach.
                My.Component.ApplicationManager.Application.Selection.GoTo(Microsoft.Office.Interop.Word.WdGoToItem.wdGoToPage,
                                                         System.Reflection.Missing.Value,
                                                         System.Reflection.Missing.Value,
                                                         4)

                ' Both values are page-relative positions in points. Test rounds them with CInt,
                ' so 71.8 and 72.3 both become 72 and count as equal.
                lPosColumn = My.Component.ApplicationManager.Application.Selection.Information(Microsoft.Office.Interop.Word.WdInformation.wdHorizontalPositionRelativeToPage)
                lPosLine = My.Component.ApplicationManager.Application.Selection.Information(Microsoft.Office.Interop.Word.WdInformation.wdVerticalPositionRelativeToPage)

                ' Moves the selection back to page 1, so the document starts with the cursor away
                ' from the target.
                My.Component.ApplicationManager.Application.Selection.GoTo(Microsoft.Office.Interop.Word.WdGoToItem.wdGoToPage,
                                                         System.Reflection.Missing.Value,
                                                         System.Reflection.Missing.Value,
                                                         1)

                ' Switches to master view and then back to the view type read before the GoTo
                ' calls, so the window ends in its original view.
                My.Component.ApplicationManager.Application.ActiveWindow.View.Type = Microsoft.Office.Interop.Word.WdViewType.wdMasterView
                My.Component.ApplicationManager.Application.ActiveWindow.View.Type = viewType

                ' Saves the working copy after the moves above.
                My.Component.ApplicationManager.Application.ActiveDocument.Save()
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            ' Pas de log car exception levée par une fonction 
            Throw

        Catch ex As Exception
            Dim pErrApSp As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)

            pErrApSp.ErrorNumber = enuExceptionNumber.AU3x4802_InitComplete_Error
            Trace.TraceError("Error : " & pErrApSp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw pErrApSp
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")

        Return MyBase.InitComplete
    End Function

    ''' <summary>
    ''' Runs a chain of readiness checks, and the first one that is not Ok is returned as it stands.
    ''' The document path is built the same way as in Init: Paths(Resources) plus
    ''' File_DestinationName_1.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        ' Starts as Nothing, is passed to GetDocument, and is then passed to the active-document
        ' and bookmark checks.
        Dim pioActiveDocument As Microsoft.Office.Interop.Word.Document = Nothing
        Dim Result As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")

        Try
            ' communes à toutes les unités
            Result = My.Component.PreTest.CommonTasks(Resources)
            If (Result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return Result
            End If

            ' Activation d'Enigma
            My.Component.ApplicationManager.Activate()

            ' Récupération du document actif
            Result = My.Component.PreTest.GetDocument(Resources, pioActiveDocument, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources),
                                                                                                                           DirectCast(Resources, V1.ResourceManager).GetStringValue("File_DestinationName_1"))))

            If (Result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return Result
            End If

            Result = My.Component.PreTest.IsDocumentActive(Resources, pioActiveDocument)
            If (Result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return Result
            End If

            ' Vérification que les bookmarks exigés par l'unité sont créés
            Dim asBookMarksToCheck(0) As String
            ' Dim asBookMarksToCheck(0) makes a one-element array, so "e01" is the only bookmark
            ' required.
            asBookMarksToCheck(0) = "e01"
            Result = My.Component.PreTest.IsBookmarkOK(Resources, pioActiveDocument, asBookMarksToCheck)
            If (Result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return Result
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            ' Pas de log car exception levée par une fonction 
            Throw

        Catch ex As Exception
            Dim pErrApSp As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)

            pErrApSp.ErrorNumber = enuExceptionNumber.AU3x4802_PreTest_Error
            Trace.TraceError("Error : " & pErrApSp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw pErrApSp
        Finally
            ' Cleared on every exit path, including the early returns inside the Try.
            pioActiveDocument = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")

        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' Grades the attempt with three checks in a fixed order. The first one that fails sets score 0
    ''' with its own message and still returns Ok, because the test itself ran. For example, a
    ''' 5-page document with the cursor on page 4 but 10 points right of the target passes the first
    ''' two checks and gets Html_Response_C.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")
        ' Instanciation du résultat
        result = New Interfaces.AssignedUnit.Result()
        Dim pioDoc As Microsoft.Office.Interop.Word.Document = My.Component.ApplicationManager.Application.ActiveDocument
        Try
            ' A document with fewer than 4 pages cannot hold the target, so this check comes
            ' before the page and position checks.
            If CInt(My.Component.ApplicationManager.Application.Selection.Information(Microsoft.Office.Interop.Word.WdInformation.wdNumberOfPagesInDocument)) < 4 Then
                result.Score = 0
                result.Message = DirectCast(Resources, V1.ResourceManager).GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' wdActiveEndPageNumber gives the page holding the active end of the selection; it
            ' must be exactly 4.
            If Not CInt(My.Component.ApplicationManager.Application.Selection.Information(Microsoft.Office.Interop.Word.WdInformation.wdActiveEndPageNumber)) = 4 Then
                result.Score = 0
                result.Message = DirectCast(Resources, V1.ResourceManager).GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_D")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' Or does not short-circuit, so both coordinates are read. A mismatch in either one
            ' fails the check after both sides are rounded by CInt.
            If Not CInt(My.Component.ApplicationManager.Application.Selection.Information(Microsoft.Office.Interop.Word.WdInformation.wdHorizontalPositionRelativeToPage)) = CInt(lPosColumn) Or
                        Not CInt(My.Component.ApplicationManager.Application.Selection.Information(Microsoft.Office.Interop.Word.WdInformation.wdVerticalPositionRelativeToPage)) = CInt(lPosLine) Then
                result.Score = 0
                result.Message = DirectCast(Resources, V1.ResourceManager).GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' Reached only when all three checks pass.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            ' Pas de log car exception levée par une fonction 
            Throw
        Catch ex As Exception
            Dim pErrApSp As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            pErrApSp.ErrorNumber = enuExceptionNumber.AU3x4802_Test_Error
            Trace.TraceError("Error : " & pErrApSp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw pErrApSp

        Finally
            pioDoc = Nothing
        End Try

        ' Only the normal path gets here, because both catch blocks rethrow.
        TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Restores the user's settings and closes the files, but only after the shared checks return
    ''' Ok. If they return None, it closes every file in the two working folders and then returns
    ''' the None state. Any other non-Ok state is returned with nothing restored or closed.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")
        Try
            Dim Result As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If (Result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                ' In the None case, a failure of the bulk close replaces the original state as the
                ' returned result.
                If (Result.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None) Then
                    'ON ferme tous les fichiers
                    Dim Result_CloseAllFilesInJalralorFolders As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If (Result_CloseAllFilesInJalralorFolders.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                        Return Result_CloseAllFilesInJalralorFolders
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return Result
            End If


            'On restaure les paramètres utilisateur 
            My.Component.TestComplete.RestoreParamDocument(pioUserParameters)

            'On ferme le fichier sur lequel on travail
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            'on appel une fonction commune aux unités
            Result = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' If closing the other files fails, the application parameters are not restored and
            ' the Jalralor folders are not closed.
            If (Result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                ' At this point the document settings have already been restored and the working
                ' file closed, even though the remaining steps are skipped.
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return Result
            End If

            'On restaure les paramètres utilisateur 
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            'On ferme tous les fichiers
            Result = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            ' A failure of this final close is returned instead of the base class result.
            If (Result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return Result
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            ' Pas de log car exception levée par une fonction 
            Throw

        Catch ex As Exception
            Dim pErrApSp As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            pErrApSp.ErrorNumber = enuExceptionNumber.AU3x4802_TestComplete_Error
            Trace.TraceError("Error : " & pErrApSp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw pErrApSp

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")

        ' Reached only after every restore and close step has succeeded.
        Return MyBase.TestComplete
    End Function

#End Region

End Class
