' Runs one Word exercise through the plugin's lifecycle phases, each overriding the base manager
' and calling the base method only after its own steps succeed. PreInit checks the application,
' empties the template folder and captures user parameters into pioUserParameters. Init and
' TestComplete read those parameters back, so PreInit must run first. Init copies the exercise
' file into the working folder, opens it in Word and saves document settings; InitComplete saves
' the active document. PreTest checks the document, Test scores whether the active document is
' marked final, and TestComplete restores settings and closes files. Every phase rethrows
' WindowsApplicationException unchanged and wraps any other exception with its own error number.
Imports System.IO
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools
Imports ApplicationWord = Microsoft.Office.Interop.Word

''' -----------------------------------------------------------------------------
''' Project	 : Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits
''' Class	 : AU3x4909
''' 
''' -----------------------------------------------------------------------------
''' <summary>
''' Manager class for assigned unit 3.4.9
''' </summary>
''' -----------------------------------------------------------------------------
Friend Class AU3x4909
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

#Region " Enumerations "

    ''' <summary>
    ''' Only the first member has an explicit value, so the others count up from it: Init is 2021971
    ''' and TestComplete is 2021975. Inserting or reordering members shifts every later number.
    ''' </summary>
    Friend Enum enuExceptionNumber
        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' PreInit error
        ''' </summary>
        ''' -----------------------------------------------------------------------------
        AU3x4909_PreInit_Error = 2021970

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Init error
        ''' </summary>
        ''' -----------------------------------------------------------------------------
        AU3x4909_Init_Error

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' InitComplete error
        ''' </summary>
        ''' -----------------------------------------------------------------------------
        AU3x4909_InitComplete_Error

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' PreTest error
        ''' </summary>
        ''' -----------------------------------------------------------------------------
        AU3x4909_PreTest_Error

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Test error
        ''' </summary>
        ''' -----------------------------------------------------------------------------
        AU3x4909_Test_Error

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' TestComplete error
        ''' </summary>
        ''' -----------------------------------------------------------------------------
        AU3x4909_TestComplete_Error
    End Enum

#End Region

#Region " Private class members "

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' The instance object of the parameters class
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Private pioUserParameters As Tools.UserParameters

#End Region

#Region " Constructor "

#End Region

#Region " Public Properties "

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Define a new guid for your manager
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property

#End Region

#Region " Protected properties & methods ( ... only if is necessary ... ) "

    ''' <summary>
    ''' Wraps pioPaths and is used in two ways: as an object (SourceFilePath, FullTemplatePath) and
    ''' as Paths(Me.Resources), which goes through the default member of Component.Paths and gives
    ''' the working destination folder.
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

#Region " Public methods "

    ''' <summary>
    ''' Returns the first non-Ok state from the installation check. Otherwise it empties the
    ''' template folder, runs the shared setup and stores the user parameters that later phases
    ''' restore.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            Dim oRS As Client.Plugin.Base.AssignedUnit.ReadyState
            ' The installation check comes first, so a non-Ok state leaves the template folder
            ' untouched and skips the base PreInit.
            oRS = My.Component.PreInit.isApplicationInstalled(Me.Resources)

            If oRS.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oRS
            End If

            ' Vide I'Arborescence de Travail
            Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))

            ' Tâches communes à toutes les UniteAffectees
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Me.Resources)

            ' save application parameters
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

        Catch oE1 As WindowsApplicationException
            ' A WindowsApplicationException already carries an error number, so it is rethrown as
            ' is rather than wrapped again.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch oE As Exception
            ' Any other failure is wrapped with this phase's number and logged once here before
            ' being thrown.
            Dim oE2 As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), oE)
            oE2.ErrorNumber = enuExceptionNumber.AU3x4909_PreInit_Error
            Trace.TraceError("Error : " & oE2.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw oE2
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' Reached only when every step above succeeded.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Copies the exercise file into the working folder, fills the template folder, opens the
    ''' working copy in Word, then stores document settings and runs the shared final tasks. Ends by
    ''' calling the base Init.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oFInfos As Client.Plugin.Base.Component.FileInfos
        Dim oFoInfos, oFoInfos2 As Client.Plugin.Base.Component.FolderInfos
        Dim oDoc As ApplicationWord.Document = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try

            ' 6 - On recopie le fichier source dans le repertoire destination
            oFoInfos = New Client.Plugin.Base.Component.FolderInfos
            ' The first copy takes one file from the source folder. The file's destination name
            ' comes from File_DestinationName_1, the same name that PreTest uses later to find the
            ' document.
            oFoInfos.SourceFolder = Paths.SourceFilePath
            oFoInfos.DestinationFolder = Paths(Me.Resources)

            oFInfos = New Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            oFoInfos.FileInfosList.Add(oFInfos)

            Client.Plugin.Base.Component.FileSystem.FileCopy(oFoInfos)

            ' The second copy reuses the source folder but targets the template folder that
            ' PreInit emptied.
            oFoInfos2 = New Client.Plugin.Base.Component.FolderInfos
            oFoInfos2.SourceFolder = Paths.SourceFilePath
            oFoInfos2.DestinationFolder = Paths.FullTemplatePath(Resources)

            Client.Plugin.Base.Component.FileSystem.FileCopy(oFoInfos2)

            ' 7 - On lance l'ouverture du docment avec Word
            oDoc = My.Component.ApplicationManager.Application.Documents.Open(System.IO.Path.GetFullPath(IO.Path.Combine(oFoInfos.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))))

            ' 8 - On acttive le document pour le mettre au premier plan
            oDoc.Activate()

            ' 9 - On maximise la fenetre du document si le document a été correctement ouvert.
            If oDoc IsNot Nothing Then
                ' The maximize goes to the application's ActiveWindow, which the Activate call
                ' above has just brought forward.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = ApplicationWord.WdWindowState.wdWindowStateMaximize

            End If

            ' Relies on pioUserParameters having been filled by PreInit. FinalTasks then receives
            ' the resources and the same Paths object used for the copies.
            My.Component.Init.SaveParamDocument(Me.pioUserParameters)
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths)

        Catch oE1 As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch oE As Exception
            Dim oE2 As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), oE)
            oE2.ErrorNumber = enuExceptionNumber.AU3x4909_Init_Error
            Trace.TraceError("Error : " & oE2.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw oE2
        Finally
            ' Only local references are dropped here; the document stays open in Word for the
            ' following phases.
            oFoInfos = Nothing
            oFInfos = Nothing
            oFoInfos2 = Nothing
            oDoc = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        ' Reached only when no exception was thrown above.
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Saves whatever document is active, guarded by a count check. When no document is open, the
    ''' save is skipped and the phase still succeeds.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' A count of zero means there is no ActiveDocument to save, so the save is not
            ' attempted.
            If My.Component.ApplicationManager.Application.Documents.Count > 0 Then
                ' 11 - On finalise le document etudiant par un save()
                My.Component.ApplicationManager.Application.ActiveDocument.Save()

            End If
        Catch oE1 As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch oE As Exception
            Dim oE2 As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), oE)
            oE2.ErrorNumber = enuExceptionNumber.AU3x4909_InitComplete_Error
            Trace.TraceError("Error : " & oE2.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw oE2
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Runs a chain of checks and returns the first non-Ok state: the shared tasks, fetching the
    ''' document, checking that it is active, then checking its bookmarks. The base PreTest runs
    ''' only if all of them pass.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Dim oDoc As ApplicationWord.Document = Nothing

        Try

            Dim oRS As Client.Plugin.Base.AssignedUnit.ReadyState

            ' Commun à toutes les UA
            oRS = My.Component.PreTest.CommonTasks(Resources)

            If oRS.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oRS
            End If

            ' Word is brought forward before the document lookup and the activity check.
            My.Component.ApplicationManager.Activate()

            ' Looks for the file at the path Init opened: the working folder combined with
            ' File_DestinationName_1. oDoc starts as Nothing and is handed to GetDocument, and the
            ' two checks after this one use it.
            oRS = My.Component.PreTest.GetDocument(Me.Resources, oDoc, System.IO.Path.GetFullPath(IO.Path.Combine(Me.Paths(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
            If oRS.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oRS
            End If

            oRS = My.Component.PreTest.IsDocumentActive(Me.Resources, oDoc)
            If oRS.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oRS
            End If

            ' The bound of 0 gives a one-element array, so exactly one bookmark name, "e01", is
            ' checked. To check more names, raise the bound and fill the new slots.
            Dim s(0) As String
            s(0) = "e01"
            oRS = My.Component.PreTest.IsBookmarkOK(Me.Resources, oDoc, s)

            If oRS.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oRS
            End If

        Catch oE1 As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch oE As Exception
            Dim oE2 As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), oE)
            oE2.ErrorNumber = enuExceptionNumber.AU3x4909_PreTest_Error
            Trace.TraceError("Error : " & oE2.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw oE2
        Finally
            oDoc = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Scores the active document: 0 with the Html_Response_A message when it is not marked final,
    ''' 100 with the well-done message when it is. Both cases return an Ok state, so the outcome is
    ''' carried only in result.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        ' Initialisation of result
        result = New Client.Plugin.Interfaces.AssignedUnit.Result()

        Dim oWordDoc As ApplicationWord.Document
        ' This is read before the Try, so a failure here propagates without this phase's error
        ' number. The result has already been reset above.
        oWordDoc = My.Component.ApplicationManager.Application.ActiveDocument

        Try
            ' 15 - On verifie que le document etudiant est deja au statut final
            If Not oWordDoc.Final Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            Else
                result.Score = 100
                result.Message = Me.Resources.HtmlWellDone

            End If

        Catch oE1 As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch oE As Exception
            Dim oE2 As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), oE)
            oE2.ErrorNumber = enuExceptionNumber.AU3x4909_Test_Error
            Trace.TraceError("Error : " & oE2.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw oE2
        Finally
            oWordDoc = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Reached only in the final-document branch; unlike the other phases, Test does not call a
        ' base method.
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Cleans up after testing in a fixed order: shared tasks, restore document settings, close the
    ''' working file and other files, restore application settings, then close files in the working
    ''' and template folders. Any non-Ok step ends the phase early.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim oRS As Client.Plugin.Base.AssignedUnit.ReadyState

            ' Tâches communes à toutes les UniteAffectees
            oRS = My.Component.TestComplete.CommonTasks(Resources)

            ' Any non-Ok state from the shared tasks ends the phase. Only the None state first
            ' attempts the folder cleanup, and a failing cleanup state replaces it. Example: None
            ' followed by an Ok cleanup returns None.
            If oRS.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                If oRS.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim oRs2 As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Me.Resources), Paths.FullTemplatePath(Me.Resources), Me.Resources)
                    If oRs2.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oRs2
                    End If

                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oRS

            End If

            ' 16 - On restore les paramettres du document 
            My.Component.TestComplete.RestoreParamDocument(pioUserParameters)

            ' 17 - On ferme toutes les fenetres sauf le document etudiant
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)
            ' Document settings are restored before the working file is closed. Application
            ' settings are restored only after the other files have closed successfully.
            oRS = My.Component.TestComplete.CloseOtherFiles(Resources)

            If oRS.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oRS
            End If

            ' 18 - On restore les paramettres de l'application
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            ' Closes remaining files in both the working folder and the template folder that Init
            ' filled.
            oRS = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Me.Resources), Paths.FullTemplatePath(Me.Resources), Me.Resources)
            If oRS.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oRS
            End If

        Catch oE1 As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch oE As Exception
            Dim oE2 As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), oE)
            oE2.ErrorNumber = enuExceptionNumber.AU3x4909_TestComplete_Error
            Trace.TraceError("Error : " & oE2.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw oE2
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Reached only when every cleanup step returned Ok.
        Return MyBase.TestComplete()
    End Function

#End Region

End Class
