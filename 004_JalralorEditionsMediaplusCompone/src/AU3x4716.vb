' Runs a six-phase lifecycle for a Word-based task. PreInit checks the application and saves its
' settings. Init copies the working file into place and opens it in Word. PreTest checks that
' document, Test scores it on whether it holds exactly one field whose code contains fillin, and
' TestComplete restores the settings and closes the files. The phases share the user parameters
' captured in PreInit and the folders given by Paths, so PreInit has to run first. Each phase
' passes a WindowsApplicationException through unchanged and wraps any other exception inside its
' Try with that phase's number from enuExceptionNumber.
#Region "Imports"

Imports eCS = Jalralor.Editions.Common.Exceptions
Imports eMPT = Jalralor.Editions.Mediaplus.Components.Office.V2007.Word

Imports Jalralor.Editions.Common.Exceptions

Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools

Imports MsWORD = Microsoft.Office.Interop.Word

#End Region

Friend Class AU3x4716
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

#Region "Overrided Properties"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

#End Region

#Region "Properties"

    ''' <summary>
    ''' Exposes the pioPaths value as eMPT.Component.Paths through CType, which throws
    ''' InvalidCastException if that value holds another type. Paths(Resources) is the working
    ''' folder, and Paths.FullTemplatePath(Resources) is the template folder that PreInit empties
    ''' and Init fills.
    ''' </summary>
    Protected Property Paths() As eMPT.Component.Paths
        Get
            Return CType(pioPaths, eMPT.Component.Paths)
        End Get
        Set(ByVal Value As eMPT.Component.Paths)
            pioPaths = Value
        End Set
    End Property

    ''' <summary>
    ''' Set only by PreInit from SaveParamApplication, then passed to Init, PreTest and
    ''' TestComplete. It stays Nothing if PreInit returned early or never ran, and the later phases
    ''' still hand it on.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

#End Region

#Region "Enums"

    ''' <summary>
    ''' Error numbers stamped on the wrapped exception, one per lifecycle phase, from 2021951 for
    ''' PreInit to 2021956 for TestComplete, so a logged number identifies the failing phase.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU3x4716_PreInit_Error = 2021951
        AU3x4716_Init_Error = 2021952
        AU3x4716_InitComplete_Error = 2021953
        AU3x4716_PreTest_Error = 2021954
        AU3x4716_Test_Error = 2021955
        AU3x4716_TestComplete_Error = 2021956
    End Enum

#End Region

#Region "Methods"
#Region "Overrided Methods"
    ''' <summary>
    ''' Returns the installation check's state as soon as it is not Ok, skipping the folder cleanup
    ''' and the settings capture. Otherwise it empties the template folder, runs the common tasks
    ''' for the application process and stores the application settings before returning the base
    ''' class result.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim objReadyClass As Client.Plugin.Base.AssignedUnit.ReadyState

            objReadyClass = My.Component.PreInit.isApplicationInstalled(Resources)

            If objReadyClass.ReadyState <> EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return objReadyClass
            End If

            ' Runs before Init, which copies files into this same template folder.
            Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))

            'Tâches communes
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            'Sauvegarde des paramètres de l'application
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with a French message naming the class and the
            ' PreInit error number, written to the trace, then thrown, with the original kept as
            ' the inner exception.
            Dim objWinException As eCS.WindowsApplicationException
            objWinException = New eCS.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            objWinException.ErrorNumber = enuExceptionNumber.AU3x4716_PreInit_Error

            Trace.TraceError("Error : " & objWinException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

            Throw objWinException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' Reached only when every step above succeeded; the state returned comes from the base
        ' class.
        Return MyBase.PreInit
    End Function


    ''' <summary>
    ''' Copies the file named File_SourceName_1 from the source folder into Paths(Resources) as
    ''' File_DestinationName_1. It also copies from the same source folder into the template folder,
    ''' then opens the copied file in Word, maximizes the window and passes pioUserParameters to
    ''' SaveParamDocument before the final common tasks.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim inoFileToCopy As Client.Plugin.Base.Component.FileInfos
        Dim inoFolderToCopy As Client.Plugin.Base.Component.FolderInfos
        Dim inoFolderToCopyInTemplate As Client.Plugin.Base.Component.FolderInfos
        Dim WordObject As MsWORD.Document = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            ' The destination name set here is reused below to build the path opened in Word.
            ' PreTest builds the same path from Paths(Resources), so the two must agree.
            inoFolderToCopy = New Client.Plugin.Base.Component.FolderInfos
            inoFolderToCopy.SourceFolder = Paths.SourceFilePath
            inoFolderToCopy.DestinationFolder = Paths(Resources)
            inoFileToCopy = New Client.Plugin.Base.Component.FileInfos( _
                            Resources.GetStringValue("File_SourceName_1"), _
                            Resources.GetStringValue("File_DestinationName_1")) 'soit individuellement

            inoFolderToCopy.FileInfosList.Add(inoFileToCopy)
            Client.Plugin.Base.Component.FileSystem.FileCopy(inoFolderToCopy)

            inoFolderToCopyInTemplate = New Client.Plugin.Base.Component.FolderInfos
            inoFolderToCopyInTemplate.SourceFolder = Paths.SourceFilePath
            inoFolderToCopyInTemplate.DestinationFolder = Paths.FullTemplatePath(Resources)
            Client.Plugin.Base.Component.FileSystem.FileCopy(inoFolderToCopyInTemplate)

            ' Open file in Jalralor directory 

            WordObject = My.Component.ApplicationManager.Application.Documents.Open( _
                    System.IO.Path.GetFullPath(System.IO.Path.Combine(inoFolderToCopy.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))) _
                )
            ' The path is made absolute with GetFullPath before Documents.Open. Activate makes the
            ' file the active document that InitComplete saves and Test reads through
            ' ActiveDocument.
            WordObject.Activate()

            If Not WordObject Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = MsWORD.WdWindowState.wdWindowStateMaximize
            End If

            'enregistrement de l'état du doc ===============================
            My.Component.Init.SaveParamDocument(pioUserParameters)
            'Tâches communes (a ne pas supprimer)
            My.Component.Init.FinalTasks(Resources, Paths)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim objWinException As eCS.WindowsApplicationException
            objWinException = New eCS.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            objWinException.ErrorNumber = enuExceptionNumber.AU3x4716_Init_Error

            Trace.TraceError("Error : " & objWinException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")

            Throw objWinException
        Finally
            ' Only the local references are cleared; the opened document stays open in Word for
            ' the later phases.
            inoFolderToCopy = Nothing
            inoFileToCopy = Nothing
            inoFolderToCopyInTemplate = Nothing
            WordObject = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function


    ''' <summary>
    ''' Saves the active document so the copied file on disk reflects its state after Init. The
    ''' Count guard skips the save when Word has no document open, since ActiveDocument fails in
    ''' that case.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        'Réalise les actions qui necissitent d'être réaliser après l'éxecution de la méthode synchrone'''
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            If My.Component.ApplicationManager.Application.Documents.Count > 0 Then
                My.Component.ApplicationManager.Application.ActiveDocument.Save()
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As System.Exception
            Dim objWinException As New eCS.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            objWinException.ErrorNumber = enuExceptionNumber.AU3x4716_InitComplete_Error

            Trace.TraceError("Error : " & objWinException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

            Throw objWinException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()

    End Function


    ''' <summary>
    ''' Runs five checks in a fixed order and returns the first state that is not Ok: profile
    ''' availability, locating the working document, whether it is active, IsNumberparagraphOK
    ''' against the saved user parameters, and the listed bookmarks. Only when all pass does it
    ''' return the base class result.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim objReadyClass As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oWordObject As MsWORD.Document = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try

            ' Tester si les éléments du profil utilisateurs sont disponibles 
            objReadyClass = My.Component.PreTest.CommonTasks(Resources)
            If objReadyClass.ReadyState <> EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyClass
            End If

            ' Brings Word forward before the document lookup, which is given the same full path
            ' that Init opened.
            My.Component.ApplicationManager.Activate()

            'récupération du document
            objReadyClass = My.Component.PreTest.GetDocument(Resources, oWordObject, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            ' oWordObject starts as Nothing, and the checks below receive whatever GetDocument
            ' leaves in it, so the lookup must come before them.
            If objReadyClass.ReadyState <> EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyClass
            End If

            'On vérifie que le document est bien actif ...
            objReadyClass = My.Component.PreTest.IsDocumentActive(Resources, oWordObject)
            If objReadyClass.ReadyState <> EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyClass
            End If

            ' Les tests

            objReadyClass = My.Component.PreTest.IsNumberparagraphOK(Resources, oWordObject, pioUserParameters)
            If objReadyClass.ReadyState <> EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyClass
            End If

            Dim vntArrayName As String()
            ' The single bookmark name e01 is the one IsBookmarkOK is asked to check in the
            ' document.
            vntArrayName = New String() {"e01"}

            objReadyClass = My.Component.PreTest.IsBookmarkOK(Resources, oWordObject, vntArrayName)
            If objReadyClass.ReadyState <> EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyClass
            End If


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim objWinException As eCS.WindowsApplicationException
            objWinException = New eCS.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            objWinException.ErrorNumber = enuExceptionNumber.AU3x4716_PreTest_Error

            Trace.TraceError("Error : " & objWinException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

            Throw objWinException
        Finally
            oWordObject = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest
    End Function


    ''' <summary>
    ''' Always replaces result with a new object and scores the active document 0 or 100. Every
    ''' normal path returns an Ok state, so the grade is carried only by result.Score and
    ''' result.Message.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oDocument As MsWORD.Document = Nothing
        Dim vntShowAll As Boolean
        Dim vntShowFieldCodes As Boolean

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        ' The active document is read before the Try, so a failure here skips the wrapping below.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        oDocument = My.Component.ApplicationManager.Application.ActiveDocument

        Try
            ' récuperation de l'état dé codes champs et dé la propriété affichage
            vntShowFieldCodes = My.Component.ApplicationManager.Application.ActiveWindow.View.ShowFieldCodes
            ' Both view flags are captured before being switched on, so the Finally block can put
            ' the user's view back whichever branch returns.
            vntShowAll = My.Component.ApplicationManager.Application.ActiveWindow.View.ShowAll

            'Activation de l'affichage de codes champs et dé la propriété affichage
            My.Component.ApplicationManager.Application.ActiveWindow.View.ShowAll = True
            My.Component.ApplicationManager.Application.ActiveWindow.View.ShowFieldCodes = True

            ' Example: a document with no fields gets Html_Response_A, and one with two fields
            ' gets Html_Response_B. Only a document with exactly one field reaches the code check.
            If oDocument.Fields.Count = 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(EnuReadyState.Ok)
            End If

            If oDocument.Fields.Count > 1 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(EnuReadyState.Ok)
            End If

            ' Word's Fields collection is 1-based, so Fields(1) is the only field here. Matching
            ' is case-insensitive through ToLower: a code reading FILLIN Nom becomes fillin nom
            ' and passes, while a DATE field gets Html_Response_C.
            If oDocument.Fields(1).Code.Text.ToLower().Contains("fillin") = False Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(EnuReadyState.Ok)
            End If

            ' Reached only for a single field whose code contains fillin; the shared well-done
            ' message replaces any response key.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim objWinException As eCS.WindowsApplicationException
            objWinException = New eCS.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            objWinException.ErrorNumber = enuExceptionNumber.AU3x4716_Test_Error

            Trace.TraceError("Error : " & objWinException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")

            Throw objWinException
        Finally
            'reset VALUE of codes champs et dé la propriété affichage
            My.Component.ApplicationManager.Application.ActiveWindow.View.ShowFieldCodes = vntShowFieldCodes
            ' The early Return statements above also pass through this Finally block, so both view
            ' flags are reset on every path out of the Try.
            My.Component.ApplicationManager.Application.ActiveWindow.View.ShowAll = vntShowAll
            oDocument = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        Return New Client.Plugin.Base.AssignedUnit.ReadyState(EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Runs the common tasks first and handles a non-Ok result before any restoring. On Ok it
    ''' restores the document settings, closes the working file, closes other files, restores the
    ''' application settings and finally closes the files in the two folders, stopping at the first
    ''' non-Ok state.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim objReadyClass As Client.Plugin.Base.AssignedUnit.ReadyState

            'on effectue les taches communes 
            objReadyClass = My.Component.TestComplete.CommonTasks(Resources)
            If objReadyClass.ReadyState <> EnuReadyState.Ok Then
                ' Example: a None state still closes the files in the working and template
                ' folders, returning that close state if it fails and the original None otherwise.
                ' Any other non-Ok state is returned with the files left as they are.
                If objReadyClass.ReadyState = EnuReadyState.None Then

                    'Suppression des fichier de type msword que l'on a ajouter 
                    Dim objCloseReadyClass As Client.Plugin.Base.AssignedUnit.ReadyState
                    objCloseReadyClass = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If objCloseReadyClass.ReadyState <> EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return objCloseReadyClass
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return objReadyClass
            End If
            ' Document settings are restored while the working file is still open, before
            ' CloseWorkingFile closes it.
            My.Component.TestComplete.RestoreParamDocument(pioUserParameters)
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' The first failure among the closing steps returns at once, leaving the application
            ' settings and folder files unrestored.
            objReadyClass = My.Component.TestComplete.CloseOtherFiles(Resources)
            If objReadyClass.ReadyState <> EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return objReadyClass
            End If

            'Restauration des paramètres de l'application
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            'Suppression des fichier de type msword que les on avait ajouter 
            objReadyClass = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            ' Runs after the application settings from PreInit have been restored; an Ok result
            ' here lets the method return the base class TestComplete state.
            If objReadyClass.ReadyState <> EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return objReadyClass
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim objWinException As eCS.WindowsApplicationException
            objWinException = New eCS.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            objWinException.ErrorNumber = enuExceptionNumber.AU3x4716_TestComplete_Error

            Trace.TraceError("Error : " & objWinException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

            Throw objWinException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete
    End Function

#End Region
#End Region
End Class
