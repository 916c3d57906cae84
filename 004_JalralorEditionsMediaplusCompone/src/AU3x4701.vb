' Runs one graded Word exercise through the plugin's phase sequence PreInit, Init, InitComplete,
' PreTest, Test and TestComplete, and grades a building block (autotext) the user was asked to
' create. PreInit checks the installation, empties the template folder and saves the user's Word
' settings in a field. Init copies the exercise document and the template folder's contents into
' place, opens the document maximised and applies the saved document settings. Test reopens the
' saved document hidden, finds the building block in its attached template and scores it 0 or 100
' through a series of checks. TestComplete restores the saved settings and closes the files it
' used.
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools.TraceHelp
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Microsoft.Office.Interop
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component.Wording
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools

''' <summary>
''' Overrides the base manager's phase methods. Each phase runs between DebutTrace and FinTrace,
''' returns early with a non-Ok ReadyState, and otherwise ends by calling the base implementation.
''' </summary>
Class AU3x4701
    Inherits V1.AssignedUnit.Manager

#Region "private variables"
    ''' <summary>
    ''' Filled by PreInit from SaveParamApplication, then passed to SaveParamDocument in Init and to
    ''' both restore calls in TestComplete, so PreInit must run before either of those phases.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
#End Region

#Region "enumerations"

    ''' <summary>
    ''' définition des numéros d'erreur gérés par cette classe
    ''' </summary>
    ''' <remarks>
    ''' Intervalle utilisé : [2021760 - 2021999]
    ''' Level 1 : Erreur système (inutilisé)
    ''' Level 2 : Erreur fonctionnelle bloquant (niveau utilisé)
    ''' </remarks>
    Friend Enum enuExceptionNumber
        ''' <summary>
        ''' Each phase method and helper tags the exceptions it wraps with its own number, all
        ''' within the range given in the remarks above.
        ''' </summary>
        AU3x4701_PreInit_Error = 2021766
        AU3x4701_Init_Error = 2021767
        AU3x4701_InitComplete_Error = 2021768
        AU3x4701_PreTest_Error = 2021769
        AU3x4701_Test_Error = 2021770
        AU3x4701_TestComplete_Error = 2021771
        AU3x4701_getBuildingBlockEntry_Error = 2021785
        AU3x4701_isDocumentOpened_Error = 2021786
    End Enum
#End Region

#Region "properties overrided"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get

    End Property


    ''' <summary>
    ''' Shadows the base Paths with a typed view of the shared pioPaths field. Paths(Resources) and
    ''' Paths.Item(Resources) are the same default-property call and give the folder that holds the
    ''' working document.
    ''' </summary>
    Protected Overloads Property Paths() As Component.Paths
        Set(ByVal Value As Component.Paths)
            pioPaths = Value
        End Set

        Get
            ' The cast fails at run time if something other than a Component.Paths was stored in
            ' pioPaths.
            Return CType(pioPaths, Component.Paths)
        End Get
    End Property


#End Region

#Region "Manager Methods overrided"

    ''' <summary>
    ''' Returns the installation check's own state when it is not Ok, so the template folder is not
    ''' emptied and no settings are saved in that case.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState
        DebutTrace(Me.GetType.ToString, "PreInit")
        Try

            '##
            '## Vérification de la version d'application installé
            '##
            Dim oReadyState As ReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If

            '##
            '## Libération du dossier des templates pour la UC
            '##
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))

            ' The user's application settings are saved only after the common preparation tasks
            ' have run; the stored object is what TestComplete later restores.
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch myJalralorException As Common.Exceptions.WindowsApplicationException
            ' An exception that is already a WindowsApplicationException is rethrown unchanged,
            ' keeping the error number set where it was raised. Any other exception is wrapped
            ' below with this phase's number and logged. Every phase method and helper uses this
            ' same two-catch pattern.
            FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch myException As Exception
            Dim myJalralorException As Common.Exceptions.WindowsApplicationException
            myJalralorException = New Common.Exceptions.WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré - initialisation de la classe : ", Me.GetType.ToString), myException)
            myJalralorException.ErrorNumber = enuExceptionNumber.AU3x4701_PreInit_Error
            Trace.TraceError(String.Concat("Error : ", myJalralorException.ToString))
            FinTrace(Me.GetType.ToString, "PreInit")
            Throw myJalralorException
        End Try
        FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every step succeeded; the base class decides the final ready state.
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            ' Copies the first source file into the working folder under its destination name,
            ' which is the same name Init opens, PreTest looks for and Test grades.
            Dim oFiles As New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            oFiles.SourceFolder = Paths.SourceFilePath
            oFiles.DestinationFolder = Paths(Resources)
            oFiles.FileInfosList.Add(New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1")))
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(oFiles)

            ' The template folder PreInit emptied receives the exercise's template.
            Dim oTemplates As New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            oTemplates.SourceFolder = Paths.SourceFilePath
            oTemplates.DestinationFolder = Paths.FullTemplatePath(Resources)
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(oTemplates)

            ' Opening by the full path built from the copy's destination folder makes the
            ' document's FullName match the full path that PreTest later compares against.
            My.Component.ApplicationManager.Application.Documents.Open(IO.Path.GetFullPath(IO.Path.Combine(oFiles.DestinationFolder, Resources.GetStringValue("File_DestinationName_1")))).Activate()
            ' Maximises the window of the document just activated, because ActiveWindow follows
            ' the Activate call on the line above.
            My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMaximize

            ' The document settings rely on the parameters stored by PreInit, and FinalTasks
            ' receives both the resources and the typed Paths.
            My.Component.Init.SaveParamDocument(pioUserParameters)
            My.Component.Init.FinalTasks(Resources, Paths)

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim oEx As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU3x4701_Init_Error
            Trace.TraceError("Error : " & oEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw oEx
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' The document count is read inside the try block, so a failure reaching Word here is wrapped
    ''' with the InitComplete error number.
    ''' </summary>
    Public Overrides Function InitComplete() As ReadyState
        DebutTrace(Me.GetType.ToString, "InitComplete")
        Try

            If (My.Component.ApplicationManager.Application.Documents.Count > 0) Then
            End If

        Catch myJalralorException As Common.Exceptions.WindowsApplicationException
            FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch myException As Exception
            Dim myJalralorException As Common.Exceptions.WindowsApplicationException
            myJalralorException = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, myException)
            myJalralorException.ErrorNumber = enuExceptionNumber.AU3x4701_InitComplete_Error
            Trace.TraceError("Error : " & myJalralorException.ToString)
            FinTrace(Me.GetType.ToString, "InitComplete")
            Throw myJalralorException
        End Try
        FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()
    End Function

    Public Overrides Function PreTest() As ReadyState
        Dim oDocument As Microsoft.Office.Interop.Word.Document = Nothing
        DebutTrace(Me.GetType.ToString, "PreTest")
        Try

            ' The common pre-test checks come first; any non-Ok state is handed back to the caller
            ' without touching Word.
            Dim oReadyState As ReadyState = My.Component.PreTest.CommonTasks(Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' Word is brought to the front before its open documents are scanned.
            My.Component.ApplicationManager.Activate()

            ' When the working document is open at exactly this full path, the hasDocument check
            ' is skipped. Otherwise hasDocument is asked about the destination folder and file
            ' name, and a non-Ok answer stops the phase.
            If Not isDocumentOpened(IO.Path.GetFullPath(IO.Path.Combine(Paths.Item(Resources), Resources.GetStringValue("File_DestinationName_1"))), True) Then
                oReadyState = My.Component.PreTest.hasDocument(Paths.Item(Resources), Resources.GetStringValue("File_DestinationName_1"), Resources)
                If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                    FinTrace(Me.GetType.ToString, "PreTest")
                    Return oReadyState
                End If
            End If

            ' The second destination name is looked for in the template folder that PreInit
            ' emptied and Init filled.
            oReadyState = My.Component.PreTest.hasTemplate(Paths.FullTemplatePath(Resources), Resources.GetStringValue("File_DestinationName_2"), Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

        Catch myJalralorException As Common.Exceptions.WindowsApplicationException
            FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch myException As Exception
            Dim myJalralorException As Common.Exceptions.WindowsApplicationException
            myJalralorException = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, myException)
            myJalralorException.ErrorNumber = enuExceptionNumber.AU3x4701_PreTest_Error
            Trace.TraceError("Error : " & myJalralorException.ToString)
            FinTrace(Me.GetType.ToString, "PreTest")
            Throw myJalralorException
        Finally
            oDocument = Nothing

        End Try
        FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' The score and message go back through the ByRef result. A graded failure still returns an Ok
    ''' ReadyState; only exceptions signal that the test itself could not run.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState
        Dim oDocument As Microsoft.Office.Interop.Word.Document = Nothing
        Dim oBlock As Microsoft.Office.Interop.Word.BuildingBlock = Nothing

        DebutTrace(Me.GetType.ToString, "Test")
        ' A fresh Result is created before any check, so the caller never sees a value from an
        ' earlier call.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
        Try
            'Error 0 : Le document n'est pas fermer
            If isDocumentOpened(Resources.GetStringValue("File_DestinationName_1"), False) Then
                ' Here the match is on the document's short name rather than its full path, so an
                ' open document with that file name in any folder also counts. The user gets
                ' response D and nothing is opened.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")

                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'Définition du document
            Dim oDocs As Microsoft.Office.Interop.Word.Documents = My.Component.ApplicationManager.Application.Documents
            ' The saved file is reopened with Visible set to False so it can be inspected without
            ' showing a window. Every exit below closes it with SaveChanges set to False, which
            ' leaves the file on disk unchanged.
            oDocument = oDocs.Open(IO.Path.GetFullPath(IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))), _
                Visible:=False)

            'Récupération de l'autotext
            oBlock = getBuildingBlockEntry(oDocument, Resources)

            'Error 1 : L'autotext n'existe pas
            If oBlock Is Nothing Then
                ' No entry whose type and name match was found in the attached template, so the
                ' user gets response A.
                oDocument.Close(SaveChanges:=False)

                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")

                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'Error 2 : Si l'autotext ne se nomme pas "entrée" ou "entrée" 
            If (oBlock.Value.ToLower <> Resources.GetStringValue("Var_AutoTextName").ToLower) _
            And (oBlock.Value.ToLower <> Resources.GetStringValue("Var_AutoTextName").ToLower & vbCr) Then


                ' The block's text has to equal the expected name, ignoring case, either alone or
                ' followed by a carriage return. With an expected name "x", the values "X" and "x"
                ' plus vbCr both pass this check, while "xy" gets response C. VB's And evaluates
                ' both comparisons.
                oDocument.Close(SaveChanges:=False)

                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")

                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'Error 3 : Si catégorie pas jalralor
            If Not oBlock.Category.Name = "JALRALOR" Then

                ' Unlike the name checks, the category must equal "JALRALOR" exactly, case
                ' included.
                oDocument.Close(SaveChanges:=False)

                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_E")
                FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")

                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'Error 4 : Si mode insertion pas autotext ou le texte
            If oBlock.InsertOptions <> Microsoft.Office.Interop.Word.WdBuildingBlockInsertOptions.wdInsertContent _
            Or oBlock.Value.ToLower = Resources.GetStringValue("Var_AutoTextName").ToLower & vbCr Then

                ' Response B is given when the insert option is anything other than
                ' wdInsertContent, or when the text is the name plus a carriage return. So "x"
                ' plus vbCr passes the name check above but fails here, and only the bare name
                ' inserted as content reaches the full score.
                oDocument.Close(SaveChanges:=False)

                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")

                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'Pas d'erreur car soit pas d'erreur soit 5
            oDocument.Close(SaveChanges:=False)
            ' Reached only after all four checks pass; the hidden document has already been
            ' closed.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch myJalralorException As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch myException As Exception
            Dim myJalralorException As WindowsApplicationException
            myJalralorException = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, myException)
            myJalralorException.ErrorNumber = enuExceptionNumber.AU3x4701_Test_Error
            Trace.TraceError("Error : " & myJalralorException.ToString)
            FinTrace(Me.GetType.ToString, "Test")
            Throw myJalralorException

        Finally
            oDocument = Nothing
            oBlock = Nothing

        End Try
        FinTrace(Me.GetType.ToString, "Test", "Ok")

        ' The base Test is not called; this method always returns its own Ok state once grading is
        ' done.
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Cleanup runs in a fixed order: common tasks, restore of document settings, closing the
    ''' working file, closing other files, restore of application settings, and then closing
    ''' everything in the working and template folders.
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState
        DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            ' Code fermeture des fichiers ouvert (en lecture seule) par Word lors de son chargement.
            Dim oReadyState As ReadyState = My.Component.TestComplete.CommonTasks(Resources)

            ' A state of None takes a separate path: the two folders are still cleaned, a failure
            ' there is returned instead, and otherwise the original None state is returned. Any
            ' other non-Ok state is returned at once.
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then

                If oReadyState.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim oReadyState2 As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.Item(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If oReadyState2.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oReadyState2
                    End If
                    FinTrace(Me.GetType.ToString, "TestComplete")

                    Return oReadyState
                Else
                    FinTrace(Me.GetType.ToString, "TestComplete")
                    Return oReadyState
                End If
            End If

            ' Uses the parameters saved in PreInit; this runs only when the common tasks returned
            ' Ok.
            My.Component.TestComplete.RestoreParamDocument(pioUserParameters)
            ' The working file is closed after the document settings have been restored.
            My.Component.TestComplete.CloseWorkingFile(Resources, 3)


            ' A non-Ok state here stops the phase before the application settings are restored.
            oReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            ' Closes what is still open in both the working folder and the template folder.
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.Item(Resources), Paths.FullTemplatePath(Resources), Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

        Catch myJalralorException As Common.Exceptions.WindowsApplicationException
            FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch myException As Exception
            Dim myJalralorException As Common.Exceptions.WindowsApplicationException
            myJalralorException = New Common.Exceptions.WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du testcomplete de la classe : ", Me.GetType.ToString), myException)
            myJalralorException.ErrorNumber = enuExceptionNumber.AU3x4701_TestComplete_Error
            Trace.TraceError(String.Concat("Error : ", myJalralorException.ToString))
            FinTrace(Me.GetType.ToString, "TestComplete")
            Throw myJalralorException
        End Try
        FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete()
    End Function

#End Region

#Region "private methods"
    ''' <summary>
    ''' Verifier si un document est ouvert
    ''' </summary>
    Private Function isDocumentOpened(ByVal sFileName As String, Optional ByVal bFullPath As Boolean = True) As Boolean
        ' Goes through Word's open documents and returns True on the first match. It compares
        ' FullName when bFullPath is True and Name otherwise, and returns False when no document
        ' matches or none are open.
        Dim oDocument As Microsoft.Office.Interop.Word.Document = Nothing
        DebutTrace(Me.GetType.ToString, "isDocumentOpened")
        Try
            For Each oDocument In My.Component.ApplicationManager.Application.Documents
                If bFullPath Then
                    ' The caller must pass an absolute path, as PreTest does through GetFullPath,
                    ' for this comparison to find the document.
                    If oDocument.FullName = sFileName Then
                        Return True
                    End If
                Else
                    If oDocument.Name = sFileName Then
                        Return True
                    End If
                End If
                oDocument = Nothing
            Next

            FinTrace(Me.GetType.ToString, "isDocumentOpened", "False")
            Return False

        Catch myJalralorException As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "isDocumentOpened")
            Throw
        Catch myException As Exception
            Dim myJalralorException As WindowsApplicationException
            myJalralorException = New WindowsApplicationException("Une erreur est survenue durant la v&rification d'un document ouvert du point 701", myException)
            myJalralorException.ErrorNumber = enuExceptionNumber.AU3x4701_isDocumentOpened_Error
            Trace.TraceError("Error : " & myJalralorException.ToString)
            FinTrace(Me.GetType.ToString, "isDocumentOpened")
            Throw myJalralorException
        End Try

    End Function

    ''' <summary>
    ''' Searches the building blocks of the document's attached template and returns the first whose
    ''' type name and entry name both match the resource values, ignoring case. It returns Nothing
    ''' when none match or the template has no entries.
    ''' </summary>
    Private Function getBuildingBlockEntry(ByVal oDocument As Microsoft.Office.Interop.Word.Document, ByVal resources As Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager) As Microsoft.Office.Interop.Word.BuildingBlock
        Dim oBlock As Microsoft.Office.Interop.Word.BuildingBlock = Nothing
        DebutTrace(Me.GetType.ToString, "getBuildingBlockEntry")
        Try

            ' Word collections start at index 1. The loop bound is read once, when the For loop
            ' starts.
            For iIndice As Integer = 1 To CType(oDocument.AttachedTemplate, Microsoft.Office.Interop.Word.Template).BuildingBlockEntries.Count
                ' AttachedTemplate is typed as Object in the interop, so it is cast to Template on
                ' each access to reach BuildingBlockEntries.
                oBlock = CType(oDocument.AttachedTemplate, Microsoft.Office.Interop.Word.Template).BuildingBlockEntries.Item(iIndice)
                'Si c'est l'autotext recherché
                If oBlock.Type.Name.ToLower() = resources.GetStringValue("Var_AutoTextField").ToLower _
                And oBlock.Name.ToLower() = resources.GetStringValue("Var_AutoTextId").ToLower Then
                    Return oBlock
                End If
            Next
            FinTrace(Me.GetType.ToString, "getBuildingBlockEntry", "Nothing")
            ' This value is what makes Test give response A.
            Return Nothing

        Catch myJalralorException As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "getBuildingBlockEntry")
            Throw
        Catch myException As Exception
            Dim myJalralorException As WindowsApplicationException

            myJalralorException = New WindowsApplicationException("Une erreur est survenue durant la vérification de la présence de l'insertion automatique du point 701", myException)
            myJalralorException.ErrorNumber = enuExceptionNumber.AU3x4701_getBuildingBlockEntry_Error
            Trace.TraceError("Error : " & myJalralorException.ToString)
            FinTrace(Me.GetType.ToString, "getBuildingBlockEntry")
            Throw myJalralorException
        End Try
    End Function

#End Region

End Class
