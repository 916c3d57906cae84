' Drives a Word-based unit through its lifecycle phases. PreInit checks that the application is
' installed, empties the template folder and saves the user's application parameters into
' pioUserParameters. Init copies the working file and template files, then opens and maximizes the
' document in Word. InitComplete saves the active document, PreTest runs a chain of checks on the
' working document, and TestComplete restores the saved parameters and closes files. Because
' pioUserParameters is filled in PreInit and read by the later phases, PreInit must run first;
' each phase wraps unexpected errors in a WindowsApplicationException carrying its own number.
Option Strict On
Option Explicit On 

Imports System
Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools
Imports Wd = Microsoft.Office.Interop.Word

Friend Class AU3x4116
    Inherits V1.AssignedUnit.Manager

    ''' <summary>
    ''' Error numbers attached to the wrapped exceptions. Values run on consecutively from the
    ''' first, so Init_Error is 2021274, InitComplete_Error 2021275, PreTest_Error 2021276,
    ''' Test_Error 2021277 and TestComplete_Error 2021278.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU3x4116_PreInit_Error = 2021273
        AU3x4116_Init_Error
        AU3x4116_InitComplete_Error
        AU3x4116_PreTest_Error
        AU3x4116_Test_Error
        AU3x4116_TestComplete_Error
    End Enum

#Region " Properties "

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Paths(Me.Resources()) goes through the default property of Component.Paths and gives the
    ''' working folder; FullTemplatePath gives the template folder. Both folders are used by Init,
    ''' PreTest and TestComplete.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = CType(value, Component.Paths)
        End Set
    End Property

#End Region

#Region " Members "

    ''' <summary>
    ''' Set only in PreInit by SaveParamApplication. It is then passed to SaveParamDocument,
    ''' IsNumberparagraphOK, RestoreParamDocument and RestoreParamApplication, so it stays Nothing
    ''' for those calls if PreInit stopped early or failed before that line.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

#End Region

#Region " Public Methods "

    Public Overrides Function PreInit() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            ' The installation check's state becomes the return value only when it is not Ok; on
            ' success the function returns MyBase.PreInit instead.
            PreInit = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            If PreInit.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Exit Function
            End If

            ' Emptying the template folder here, before Init copies template files into it, keeps
            ' files from an earlier run from remaining there.
            FileSystem.EmptyTheFolder(Me.Paths.FullTemplatePath(Me.Resources()))
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)


        Catch capte As WindowsApplicationException
            ' A WindowsApplicationException is rethrown unchanged so it keeps its own error
            ' number. Any other exception is wrapped with this phase's number and logged before
            ' being thrown.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch expt As System.Exception
            Dim capte As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré - initialisation de la classe : ", Me.GetType.ToString), expt)
            capte.ErrorNumber = CInt(enuExceptionNumber.AU3x4116_PreInit_Error)
            Trace.TraceError(String.Concat("Error : ", capte.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw capte

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit
    End Function

    ''' <summary>
    ''' Copies File_SourceName_1 from the source folder into the working folder under the name
    ''' File_DestinationName_1. It then copies from the same source folder into the template path,
    ''' using a FolderInfos whose FileInfosList has no entries added. Finally it opens the copied
    ''' file in Word and saves the document parameters.
    ''' </summary>
    Public Overrides Function Init() As ReadyState
        Dim pioWordDoc As Wd.Document = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim pioFileInfos As FileInfos
        Dim pioFolderSource As FolderInfos
        Dim pioFolderDocumentTemplate As FolderInfos

        Try
            pioFolderSource = New FolderInfos
            pioFolderSource.SourceFolder = Me.Paths.SourceFilePath
            pioFolderSource.DestinationFolder = Me.Paths(Me.Resources())

            pioFileInfos = New FileInfos(CType(Me.Resources(), V1.ResourceManager).GetStringValue("File_SourceName_1"), CType(Me.Resources(), V1.ResourceManager).GetStringValue("File_DestinationName_1"))
            pioFolderSource.FileInfosList.Add(pioFileInfos)
            FileSystem.FileCopy(pioFolderSource)

            ' On rajoute les fichiers indispensables au template
            pioFolderDocumentTemplate = New FolderInfos
            pioFolderDocumentTemplate.SourceFolder = Me.Paths.SourceFilePath()
            pioFolderDocumentTemplate.DestinationFolder = Me.Paths.FullTemplatePath(Me.Resources())
            FileSystem.FileCopy(pioFolderDocumentTemplate)

            ' on ouvre le fichier test
            With My.Component.ApplicationManager.Application.Documents
                ' For a working folder "C:\w" and a destination name "doc.docx", the path opened
                ' is "C:\w\doc.docx". GetFullPath resolves any relative parts against the current
                ' directory.
                pioWordDoc = .Open(IO.Path.GetFullPath(IO.Path.Combine(pioFolderSource.DestinationFolder, CType(Me.Resources(), V1.ResourceManager).GetStringValue("File_DestinationName_1"))))
                pioWordDoc.Activate()
            End With

            ' On redimensionne la fenetre de word
            If pioWordDoc IsNot Nothing Then My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Wd.WdWindowState.wdWindowStateMaximize

            ' This runs only after the document has been opened and activated, and before
            ' FinalTasks.
            My.Component.Init.SaveParamDocument(pioUserParameters)
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths)

        Catch capte As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch expt As System.Exception
            Dim capte As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType.ToString), expt)
            capte.ErrorNumber = CInt(enuExceptionNumber.AU3x4116_Init_Error)
            Trace.TraceError(String.Concat("Error : ", capte.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw capte

        Finally
            ' Only local references are cleared here; the document is not closed and stays open in
            ' Word for InitComplete and the test phases.
            pioFolderSource = Nothing
            pioFileInfos = Nothing
            pioFolderDocumentTemplate = Nothing
            pioWordDoc = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function

    ''' <summary>
    ''' Saves whichever document is active. The Count check avoids reading ActiveDocument when Word
    ''' has no documents open, since Word raises an error in that case.
    ''' </summary>
    Public Overrides Function InitComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' s'il y a le document de travail, on sauvegarde les modifications
            If My.Component.ApplicationManager.Application.Documents.Count > 0 Then
                My.Component.ApplicationManager.Application.ActiveDocument.Save()
            End If

        Catch capte As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch expt As Exception
            Dim capte As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, expt)
            capte.ErrorNumber = CInt(enuExceptionNumber.AU3x4116_InitComplete_Error)
            Trace.TraceError("Error : " & capte.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw capte
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

    ''' <summary>
    ''' Runs the checks in a fixed order and returns the first state that is not Ok. MyBase.PreTest
    ''' is returned only when every check passes.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState
        Dim pioWordDoc As Wd.Document = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            Dim retour As ReadyState

            retour = My.Component.PreTest.CommonTasks(Me.Resources)
            If retour.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return retour
            End If

            My.Component.ApplicationManager.Activate()
            ' The working file path is built the same way as in Init, so this looks for the
            ' document that Init opened. pioWordDoc goes in as Nothing and is handed on to the
            ' later checks.
            retour = My.Component.PreTest.GetDocument(Me.Resources, pioWordDoc, IO.Path.GetFullPath(IO.Path.Combine(Me.Paths(Me.Resources()), CType(Me.Resources(), V1.ResourceManager).GetStringValue("File_DestinationName_1"))))
            If retour.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return retour
            End If

            retour = My.Component.PreTest.IsDocumentActive(Me.Resources, pioWordDoc)
            If retour.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return retour
            End If

            retour = My.Component.PreTest.IsNumberparagraphOK(Me.Resources, pioWordDoc, Me.pioUserParameters)
            If retour.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return retour
            End If

            ' Only the bookmarks "e01" and "s01" are checked.
            Dim ListeSigles() As String = {"e01", "s01"}
            retour = My.Component.PreTest.IsBookmarkOK(Me.Resources, pioWordDoc, ListeSigles)

            If retour.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return retour
            End If
            ' Contrôle si le document a un thème opulent
            retour = My.Component.PreTest.isOpulentTheme(Me.Resources, pioWordDoc.DocumentTheme)
            ' The theme check reads DocumentTheme from pioWordDoc, so it depends on the earlier
            ' checks having returned Ok with that document.
            If retour.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return retour
            End If

        Catch capte As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch expt As Exception
            Dim capte As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré-test de la classe : ", Me.GetType.ToString), expt)
            capte.ErrorNumber = CInt(enuExceptionNumber.AU3x4116_PreTest_Error)
            Trace.TraceError(String.Concat("Error : ", capte.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw capte

        Finally
            ' Clears the local reference only; the document itself stays open.
            pioWordDoc = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest

    End Function

    ''' <summary>
    ''' Restores parameters and closes the files opened during the run. If CommonTasks is not Ok,
    ''' the parameters are not restored and that state is returned. When the state is None, all
    ''' files in the working and template folders are closed first, and a failed close returns its
    ''' own state instead.
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try

            Dim retour As ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If retour.ReadyState <> ReadyState.EnuReadyState.Ok Then

                ' ***** Dans certains cas il faut fermer tous les fichiers. Exemple permissions WindowsApplication 
                If retour.ReadyState = ReadyState.EnuReadyState.None Then

                    Dim retourFermeture As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources()), Me.Paths.FullTemplatePath(Me.Resources()), Me.Resources)
                    If retourFermeture.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return retourFermeture

                    End If
                End If

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return retour
            End If

            ' Document parameters are restored while the working file is still open, before
            ' CloseWorkingFile closes it.
            My.Component.TestComplete.RestoreParamDocument(Me.pioUserParameters)

            ' on ferme le fichier de travail
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)
            ' Only the result of CloseOtherFiles decides whether to stop here. If it is not Ok,
            ' RestoreParamApplication and the final folder-wide close are skipped.
            retour = My.Component.TestComplete.CloseOtherFiles(Me.Resources)

            If retour.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return retour
            End If

            ' Application parameters are restored after the document-level files are closed,
            ' reversing the order in which PreInit and Init saved them.
            My.Component.TestComplete.RestoreParamApplication(Me.pioUserParameters)

            ' A last pass closes anything still open from the working or template folders; a
            ' non-Ok result is returned in place of the base result.
            retour = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources()), Me.Paths.FullTemplatePath(Me.Resources()), Me.Resources)

            If retour.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return retour
            End If

        Catch capte As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch expt As Exception
            Dim capte As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du testcomplete de la classe : ", Me.GetType.ToString), expt)
            capte.ErrorNumber = CInt(enuExceptionNumber.AU3x4116_TestComplete_Error)
            Trace.TraceError(String.Concat("Error : ", capte.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw capte
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Reached only when CommonTasks, CloseOtherFiles and the folder-wide close all returned
        ' Ok.
        Return MyBase.TestComplete
    End Function

#End Region

#Region " Private Methods "

#End Region

End Class
