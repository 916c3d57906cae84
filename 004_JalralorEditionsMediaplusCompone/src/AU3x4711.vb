' Drives one Word-based unit through the manager's lifecycle phases. PreInit checks that the
' application is installed, clears the template working folder and saves the user's application
' settings. Init copies two files and the template into working folders, opens the first file in
' Word and saves document settings, and InitComplete turns that document into a form-letter mail
' merge whose data source is the second copied file. PreTest runs a chain of readiness checks on
' the document, and TestComplete restores the saved settings and closes the files. The saved
' settings live in one field shared by PreInit, Init and TestComplete, so PreInit must run first;
' when a step fails, a phase returns a non-Ok state or throws before reaching the base
' implementation.
Imports System.IO
Imports System.Windows.Forms
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component
Imports MsWord = Microsoft.Office.Interop.Word

''' <summary>
''' Inherits the manager base, whose phase methods are called after this class's own steps and which
''' supplies the Resources used throughout.
''' </summary>
Friend Class AU3x4711
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

    ''' <summary>
    ''' Error numbers set on the WindowsApplicationException that wraps an unexpected exception in
    ''' each overridden phase; a WindowsApplicationException raised inside a phase is rethrown
    ''' unchanged and keeps its own number.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU3x4711_PreInit_Error = 2021909
        AU3x4711_Init_Error = 2021910
        AU3x4711_InitComplete_Error = 2021911
        AU3x4711_PreTest_Error = 2021912
        AU3x4711_Test_Error = 2021913
        AU3x4711_TestComplete_Error = 2021914
    End Enum

    #Region "Variables"
    ''' <summary>
    ''' Settings captured by SaveParamApplication in PreInit, handed to SaveParamDocument in Init
    ''' and to RestoreParamDocument and RestoreParamApplication in TestComplete; it stays Nothing
    ''' until PreInit reaches that step.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
    #End Region

    #Region "Propriétés"

    ''' <summary>
    ''' Exposes the paths field as the Word component Paths type; the getter casts with CType, so a
    ''' value of another type would raise InvalidCastException when read.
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

    #Region "Constructeurs"
    Sub New()

        MyBase.New()

    End Sub
    #End Region

    #Region "Methodes publiques"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Dim ioGUID As System.Guid = New System.Guid
            Return ioGUID

        End Get
    End Property

    Public Overrides Function PreInit() As ReadyState

        ' In every method here, each return and throw path calls FinTrace to pair this DebutTrace
        ' call.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            ' A non-Ok state returns before the folder is emptied or any settings are saved, and
            ' the base PreInit is not called.
            Dim ReadyStateApplication As ReadyState = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            If ReadyStateApplication.ReadyState <> ReadyState.EnuReadyState.Ok Then
                'pioApplication n'est pas installée, on sort en erreur
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return ReadyStateApplication

            End If
            'On vide le répertoire de travail
            FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Me.Resources))
            'Taches communes
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)

            'Sauvegarde des parametres de l'application
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

        Catch oExcept As WindowsApplicationException

            ' Exceptions already of this type are rethrown with Throw alone, which keeps their
            ' stack trace.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch oExcept As Exception

            ' Any other exception is wrapped with the class name and the PreInit number, traced as
            ' an error and thrown, with the original kept as the inner exception.
            Dim oExcept2 As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, oExcept)
            oExcept2.ErrorNumber = enuExceptionNumber.AU3x4711_PreInit_Error
            Trace.TraceError("Error : " & oExcept2.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw oExcept2
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when the install check passed and the emptying, common tasks and settings
        ' capture all completed without throwing.
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As ReadyState
        Dim docOrigin As MsWord.Document = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        ' One FileInfos variable is reused for both file entries, since each is added to the list
        ' before the variable is reassigned.
        Dim iFileInfos As FileInfos
        Dim iFolderInfos, iFolderInfosTemplate As FolderInfos
        Try


            ' Copie du document include sur le post
            iFolderInfos = New FolderInfos
            ' Each file goes from the source path into the working folder given by Paths for these
            ' resources, renamed from its File_SourceName_n resource to its File_DestinationName_n
            ' resource; destination 1 becomes the Word document and destination 2 the mail-merge
            ' data source used by InitComplete.
            iFolderInfos.SourceFolder() = Paths.SourceFilePath()
            iFolderInfos.DestinationFolder() = Paths(Resources)
            iFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            iFolderInfos.FileInfosList.Add(iFileInfos)
            iFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_2"), Resources.GetStringValue("File_DestinationName_2"))
            iFolderInfos.FileInfosList.Add(iFileInfos)
            FileSystem.FileCopy(iFolderInfos)

            'Copie du template sur le répertoire d'utilisation du template
            iFolderInfosTemplate = New FolderInfos
            ' This copy targets the template folder that PreInit emptied; no file entries are
            ' added to this FolderInfos, so what gets copied is left to FileSystem.FileCopy.
            iFolderInfosTemplate.SourceFolder() = Paths.SourceFilePath()
            iFolderInfosTemplate.DestinationFolder() = Paths.FullTemplatePath(Resources)
            FileSystem.FileCopy(iFolderInfosTemplate)

            'Ouverture du document
            docOrigin = My.Component.ApplicationManager.Application.Documents.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(iFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            ' The path opened above comes from Path.Combine, which returns the file name alone if
            ' that resource value is rooted, and GetFullPath resolves a relative folder against
            ' the current directory; activating the document makes it Word's ActiveDocument, which
            ' InitComplete works on.
            docOrigin.Activate()


            If Not docOrigin Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = MsWord.WdWindowState.wdWindowStateMaximize
            End If
            'Sauvegarde des parametres du document
            My.Component.Init.SaveParamDocument(pioUserParameters)

            'Taches finales
            My.Component.Init.FinalTasks(Me.Resources, Paths)

        Catch oExcept As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch oExcept As Exception

            Dim oExcept2 As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, oExcept)
            oExcept2.ErrorNumber = enuExceptionNumber.AU3x4711_Init_Error
            Trace.TraceError("Error : " & oExcept2.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw oExcept2
        Finally
            ' The finally block only drops these local references, whichever way the method
            ' leaves; it does not close the document, which stays open for the next phases.
            If iFolderInfos IsNot Nothing Then
                iFolderInfos = Nothing
            End If

            If iFileInfos IsNot Nothing Then
                iFileInfos = Nothing
            End If

            If iFolderInfosTemplate IsNot Nothing Then
                iFolderInfosTemplate = Nothing
            End If

            If docOrigin IsNot Nothing Then
                docOrigin = Nothing
            End If

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' With no open document the method does nothing and returns the base result; otherwise
            ' it works on whatever document is active, expected to be the one Init opened.
            If My.Component.ApplicationManager.Application.Documents.Count > 0 Then
                ' Fields are refreshed before the mail merge is set up, and the document is saved
                ' only after the data source is attached.
                My.Component.ApplicationManager.Application.ActiveDocument.Content.Fields.Update()
                My.Component.ApplicationManager.Application.ActiveDocument.MailMerge.MainDocumentType = MsWord.WdMailMergeMainDocType.wdFormLetters

                ' The data source is destination file 2 in the working folder, its path built the
                ' same way as the document path in Init.
                My.Component.ApplicationManager.Application.ActiveDocument.MailMerge.OpenDataSource(System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_2"))))

                'Sauvegarde du document
                My.Component.ApplicationManager.Application.ActiveDocument.Save()
            End If
        Catch oExcept As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch oExcept As Exception

            ' This message reuses the Init wording; only the InitComplete error number tells the
            ' two phases apart.
            Dim oExcept2 As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, oExcept)
            oExcept2.ErrorNumber = enuExceptionNumber.AU3x4711_InitComplete_Error
            Trace.TraceError("Error : " & oExcept2.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw oExcept2
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    Public Overrides Function PreTest() As ReadyState
        ' x holds the result of each check in turn; the first one that is not Ok is returned at
        ' once, so the later checks and the base PreTest never run.
        Dim x As ReadyState
        Dim docOrigin As MsWord.Document = Nothing
        Dim vBookMark() As String
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try

            'Tâches communes
            x = My.Component.PreTest.CommonTasks(Me.Resources)
            If x.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return x
            End If

            'Activation de Word
            My.Component.ApplicationManager.Activate()

            'Ouverture du document
            x = My.Component.PreTest.GetDocument(Me.Resources, docOrigin, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If x.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return x
            End If

            'Test d'activation
            x = My.Component.PreTest.IsDocumentActive(Me.Resources, docOrigin)
            If x.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return x
            End If

            'Presence extra-balise
            vBookMark = New String() {"e01"}
            ' IsBookmarkOK receives a one-element array holding the bookmark name e01.
            x = My.Component.PreTest.IsBookmarkOK(Me.Resources, docOrigin, vBookMark)
            If x.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return x
            End If

            ' Last check in the chain; only when it and every earlier check return Ok does the
            ' base PreTest run.
            x = My.Component.PreTest.isMergedDocument(Me.Resources, docOrigin)
            If x.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return x
            End If

        Catch oExcept As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch oExcept As Exception

            Dim oExcept2 As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, oExcept)
            oExcept2.ErrorNumber = enuExceptionNumber.AU3x4711_PreTest_Error
            Trace.TraceError("Error : " & oExcept2.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw oExcept2
        Finally

            ' Only the local reference is cleared; the document itself is not closed here.
            If docOrigin IsNot Nothing Then
                docOrigin = Nothing
            End If

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    Public Overrides Function TestComplete() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try

            'Actions communes
            Dim Ready As ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            ' A None state from the common tasks triggers a close of anything still open in the
            ' working and template folders. Example: Ready None with the close Ok returns None;
            ' Ready None with the close not Ok returns the close state; any other non-Ok Ready is
            ' returned without closing.
            If Ready.ReadyState <> ReadyState.EnuReadyState.Ok Then
                If Ready.ReadyState = ReadyState.EnuReadyState.None Then
                    'On ferme le fichier s'il est encore ouvert
                    Dim ReadyClose As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Me.Resources), Paths.FullTemplatePath(Me.Resources), Me.Resources)
                    If ReadyClose.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return ReadyClose
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return Ready
            End If

            'Restauration des parametres d'application
            My.Component.TestComplete.RestoreParamDocument(pioUserParameters)

            'Fermeture du document
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            'Fermer les fichiers supplementaires
            Ready = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' Document settings were restored while the working file was still open, then that
            ' file and the other files were closed; a failure here returns before application
            ' settings are restored or the folders are swept.
            If Ready.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return Ready
            End If
            'Restauration des parametres d'application
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)
            'On ferme le fichier s'il est encore ouvert
            Ready = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Me.Resources), Paths.FullTemplatePath(Me.Resources), Me.Resources)
            ' The final sweep of both folders runs after application settings are restored, and
            ' its non-Ok state is returned without calling the base TestComplete.
            If Ready.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return Ready
            End If

        Catch oExcept As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch oExcept As Exception

            Dim oExcept2 As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, oExcept)
            oExcept2.ErrorNumber = enuExceptionNumber.AU3x4711_TestComplete_Error
            Trace.TraceError("Error : " & oExcept2.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw oExcept2
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

    Private Function Empty(ByVal s As String) As Boolean
        If s = "" Then Return True Else Return False
    End Function
    #End Region

End Class
