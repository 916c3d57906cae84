' Drives one Word exercise through the six base-manager phases in order: PreInit, Init,
' InitComplete, PreTest, Test and TestComplete. PreInit checks that the application is installed,
' empties the template folder and captures application settings into pioUserParameters. Init
' copies the exercise file, opens it in Word and saves document settings from that same object.
' PreTest checks the open document and its "e01" bookmark, and Test scores it on whether revision
' tracking is on. TestComplete restores the captured settings and closes files. Each phase returns
' the first non-Ok ReadyState it meets, and otherwise returns the base implementation's result
' (Test returns its own Ok).
Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component

Class AU3x4904
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

#Region "VarPrivate"
    ''' <summary>
    ''' Assigned only by PreInit through SaveParamApplication, then read by Init (SaveParamDocument)
    ''' and by TestComplete (RestoreParamDocument, RestoreParamApplication). It therefore stays
    ''' Nothing if PreInit returned early or threw before that assignment.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
#End Region

#Region "enum"
    ''' <summary>
    ''' One error number per phase, each set on the exception a phase builds when it wraps an
    ''' unexpected error; the values run consecutively from PreInit to TestComplete, so the number
    ''' alone tells which phase failed.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU3x4904_PreInit_Error = 2021838
        AU3x4904_Init_Error = 2021839
        AU3x4904_InitComplete_Error = 2021840
        AU3x4904_PreTest_Error = 2021841
        AU3x4904_Test_Error = 2021842
        AU3x4904_TestComplete_Error = 2021843
    End Enum
#End Region

#Region "Constructor"
    Public Sub New()
        MyBase.New()
    End Sub
#End Region

#Region "Properties"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Init, PreTest and TestComplete all derive their folders from this object, through both the
    ''' Resources-indexed form and FullTemplatePath.
    ''' </summary>
    Protected Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component.Paths
        Get
            Return Me.pioPaths
        End Get
        Set(ByVal value As Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component.Paths)
            Me.pioPaths = value
        End Set
    End Property
#End Region

#Region "Phase1 - Préinit"
    ''' <summary>
    ''' Runs four steps in sequence: the installation check, emptying the template folder,
    ''' CommonTasks with the application process name, and capturing user parameters. Only a full
    ''' success falls through to MyBase.PreInit(), whose state becomes the phase result.
    ''' </summary>
    Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")

        Try
            Dim myReadyState As ReadyState

            ' Vérifie si l’application est installée
            myReadyState = My.Component.PreInit.isApplicationInstalled(Me.Resources)

            ' A non-Ok installation check returns at once, so the folder is not emptied and
            ' pioUserParameters is not captured.
            If (myReadyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return myReadyState
            End If

            ' Vide le dossier JalralorTemp
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.EmptyTheFolder( _
                Me.Paths.FullTemplatePath(Me.Resources))

            ' Libération des verrous éventuels sur
            ' certaines entrées de la base de registre
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, _
                                         Me.Resources)

            pioUserParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

        Catch ex As Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw

        Catch ex As Exception
            Dim myBaseException As Exceptions.WindowsApplicationException
            myBaseException = New Exceptions.WindowsApplicationException( _
            "Une erreur est survenue durant la phase de pré - initialisation " & _
            "de la classe : " & Me.GetType.ToString(), ex)
            myBaseException.ErrorNumber = enuExceptionNumber.AU3x4904_PreInit_Error
            Trace.TraceError("Error : " & myBaseException.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw myBaseException

        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
        Return MyBase.PreInit()
    End Function
#End Region

#Region "Phase2 - Init"
    ''' <summary>
    ''' Copies the source file to the working folder, copies the source folder to the template path,
    ''' opens the working copy in Word and maximises its window. It then saves document settings and
    ''' runs FinalTasks; on success the base Init result is returned.
    ''' </summary>
    Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim myFilesInfo As FileInfos
        Dim myFolderInfoSrc As FolderInfos
        Dim myFolderInfoTmp As FolderInfos
        Dim myDocument As Microsoft.Office.Interop.Word.Document = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")

        Try
            Dim myDocuments As Microsoft.Office.Interop.Word.Documents

            ' Fichier Complet - Copy
            myFolderInfoSrc = New FolderInfos()
            ' The full-file copy goes from SourceFilePath into Paths(Resources), carrying a single
            ' source/destination name pair read from resources.
            myFolderInfoSrc.SourceFolder = Me.Paths.SourceFilePath
            myFolderInfoSrc.DestinationFolder = Me.Paths(Me.Resources)

            myFilesInfo = New FileInfos( _
                Me.Resources.GetStringValue("File_SourceName_1"), _
                Me.Resources.GetStringValue("File_DestinationName_1"))

            myFolderInfoSrc.FileInfosList.Add(myFilesInfo)

            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(myFolderInfoSrc)

            ' Fichier Template - Copy
            myFolderInfoTmp = New FolderInfos()
            myFolderInfoTmp.SourceFolder = Me.Paths.SourceFilePath
            myFolderInfoTmp.DestinationFolder = _
                Me.Paths.FullTemplatePath(Me.Resources)

            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(myFolderInfoTmp)

            ' Word ouverture des fichiers
            myDocuments = My.Component.ApplicationManager.Application.Documents()

            ' The path is built from the same destination folder and File_DestinationName_1 used
            ' for the copy, so Word opens exactly the file just copied; GetFullPath turns the
            ' combined path into an absolute one.
            myDocument = myDocuments.Open( _
                System.IO.Path.GetFullPath( _
                System.IO.Path.Combine( _
                    myFolderInfoSrc.DestinationFolder, _
                    Me.Resources.GetStringValue("File_DestinationName_1"))))

            myDocument.Activate()

            If myDocument IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMaximize
            End If

            ' Sauvegarde des params document : etat suivi des modif
            My.Component.Init.SaveParamDocument(pioUserParameters)

            ' Libération des verrous éventuels sur
            ' certains fichiers de l’Image orientations
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths)

        Catch ex As Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw

        Catch ex As Exception
            Dim myBaseException As Exceptions.WindowsApplicationException
            myBaseException = New Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la phase d'initialisation " & _
                "de la classe : " & Me.GetType.ToString(), ex)
            myBaseException.ErrorNumber = enuExceptionNumber.AU3x4904_Init_Error
            Trace.TraceError("Error : " & myBaseException.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw myBaseException

        Finally
            ' Runs on success and on failure alike, dropping the local references to the folder
            ' descriptions and the Word document.
            myFolderInfoTmp = Nothing
            myFilesInfo = Nothing
            myFolderInfoSrc = Nothing
            myDocument = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
        Return MyBase.Init()
    End Function
#End Region

#Region "Phase3 - InitComplete"
    ''' <summary>
    ''' Acts only when Word has at least one document open; with none, it goes straight to the base
    ''' InitComplete.
    ''' </summary>
    Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")

        Try
            ' Mise à jour du fichier source JalralorTemp
            ' à partir du fichier source Jalralor
            If My.Component.ApplicationManager.Application.Documents.Count > 0 Then

                ' Word : masque la barre de révision
                Try
                    ' Indexing CommandBars with a name Word does not have raises
                    ' ArgumentException. That exception is swallowed here so a missing bar does
                    ' not stop the save below, while any other error still reaches the outer
                    ' handler.
                    My.Component.ApplicationManager.Application.CommandBars("reviewing").Visible = False
                Catch ex As ArgumentException
                End Try

                ' Word : enregistre le document
                My.Component.ApplicationManager.Application.ActiveDocument.Save()

            End If

        Catch ex As Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw

        Catch ex As Exception
            Dim wEx As New Exceptions.WindowsApplicationException _
                ("Une erreur est survenue durant la phase d'initialisation " & _
                 "de la classe : " & Me.GetType.ToString(), ex)
            wEx.ErrorNumber = enuExceptionNumber.AU3x4904_InitComplete_Error
            Trace.TraceError("Error : " & wEx.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw wEx

        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function
#End Region

#Region "Phase4 - PreTest"
    ''' <summary>
    ''' Runs five steps in sequence and returns the first non-Ok state: CommonTasks, activating
    ''' Word, fetching the working document, checking that it is active, and checking its bookmarks.
    ''' The base PreTest runs only when every check passes.
    ''' </summary>
    Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim myReadyState As ReadyState
        Dim myDocument As Microsoft.Office.Interop.Word.Document = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")

        Try
            Dim bookmarksName() As String

            ' Libération éventuelle des verrous
            ' sur certaines entrées de la base de registre
            myReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If (myReadyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return myReadyState
            End If

            ' Active l'application
            My.Component.ApplicationManager.Activate()

            ' Récupère le document
            myReadyState = My.Component.PreTest.GetDocument( _
                Me.Resources, myDocument, _
                System.IO.Path.GetFullPath( _
                System.IO.Path.Combine( _
                    Me.Paths(Me.Resources), _
                    Me.Resources.GetStringValue("File_DestinationName_1"))))

            If (myReadyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return myReadyState
            End If

            ' Vérifie que le document est actif
            myReadyState = My.Component.PreTest.IsDocumentActive( _
                Me.Resources, myDocument)
            If (myReadyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return myReadyState
            End If

            ' ReDim with upper bound 0 gives a one-element array, so exactly one bookmark name,
            ' "e01", is checked.
            ReDim bookmarksName(0)
            bookmarksName(0) = "e01"

            myReadyState = My.Component.PreTest.IsBookmarkOK( _
                Me.Resources, _
                myDocument, _
                bookmarksName)

            If (myReadyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return myReadyState
            End If

        Catch ex As Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw

        Catch ex As Exception
            Dim myBaseException As Exceptions.WindowsApplicationException
            myBaseException = New Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la phase de pré-test " & _
                "de la classe : " & Me.GetType.ToString(), ex)
            myBaseException.ErrorNumber = enuExceptionNumber.AU3x4904_PreTest_Error
            Trace.TraceError("Error : " & myBaseException.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw myBaseException

        Finally
            myDocument = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function
#End Region

#Region "Phase5 - Test"
    ''' <summary>
    ''' Replaces whatever result the caller passed with a new Result. With revision tracking off,
    ''' the score is 0 and the message comes from Html_Response_A. With it on, the score is 100 and
    ''' the message is HtmlWellDone. Both paths return a new Ok state rather than the base Test
    ''' result.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim document As Microsoft.Office.Interop.Word.Document = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")

        result = New Interfaces.AssignedUnit.Result
        ' This read of ActiveDocument sits before the Try, so an error here reaches the caller
        ' without being wrapped in the Test error number.
        document = My.Component.ApplicationManager.Application.ActiveDocument

        Try
            ' Document : suivi des modifications
            If (document.TrackRevisions = False) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")

                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")

                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch ex As Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw

        Catch ex As Exception
            Dim myBaseException As Exceptions.WindowsApplicationException
            myBaseException = New Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la phase du test " & _
                "de la classe : " & Me.GetType.ToString(), ex)
            myBaseException.ErrorNumber = enuExceptionNumber.AU3x4904_Test_Error
            Trace.TraceError("Error : " & myBaseException.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw myBaseException

        Finally
            document = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function
#End Region

#Region "Phase6 - TestComplete"
    ''' <summary>
    ''' Starts with CommonTasks. On Ok it restores document settings, closes working file 1 and the
    ''' other files, restores application settings, then closes everything in the working and
    ''' template folders. Any non-Ok close result is returned at once.
    ''' </summary>
    Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim myReadyState As ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")

        Try
            ' Libération éventuelle des verrous
            ' sur certaines entrées de la base de registre
            myReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)

            ' Si les tâches n'ont pas étaient réalisées, ferme les
            ' fichiers et libère les verrous sur certains fichiers
            If (myReadyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then

                ' Only the None state triggers the fallback cleanup; any other non-Ok state from
                ' CommonTasks is returned unchanged without it. For example, None followed by a
                ' successful cleanup leaves myReadyState Ok, and that Ok is returned below without
                ' running the restore steps.
                If (myReadyState.ReadyState = ReadyState.EnuReadyState.None) Then
                    myReadyState = _
                        My.Component.TestComplete.CloseAllFilesInJalralorFolders( _
                            Me.Paths(Me.Resources), _
                            Me.Paths.FullTemplatePath(Me.Resources), _
                            Me.Resources)

                    If (myReadyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                        Return myReadyState
                    End If
                End If

                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return myReadyState
            End If

            ' Restaure les paramètres suivi des modif
            My.Component.TestComplete.RestoreParamDocument(pioUserParameters)

            ' Ferme les différents fichiers sources
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            myReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If (myReadyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return myReadyState
            End If

            ' Restore Parametres Applications
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            ' This final sweep covers both the working folder and the template folder. Its failure
            ' is returned in place of the base TestComplete result.
            myReadyState = _
                My.Component.TestComplete.CloseAllFilesInJalralorFolders( _
                    Me.Paths(Me.Resources), _
                    Me.Paths.FullTemplatePath(Me.Resources), _
                    Me.Resources)

            If (myReadyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return myReadyState
            End If


        Catch ex As Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw

        Catch ex As Exception
            Dim wEx As New Exceptions.WindowsApplicationException _
                ("Une erreur est survenue durant la phase du testcomplete " & _
                 "de la classe : " & Me.GetType.ToString(), ex)
            wEx.ErrorNumber = enuExceptionNumber.AU3x4904_TestComplete_Error
            Trace.TraceError("Error : " & wEx.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw wEx
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
        Return MyBase.TestComplete()
    End Function
#End Region

End Class
