' Runs one Word-based assigned unit through its lifecycle phases. PreInit checks that the
' application is installed, empties the template folder and saves the application settings into
' pioUserParameters. Init copies the blank file and the template, then opens the copy in Word.
' InitComplete saves that document, PreTest checks it against a chain of conditions, and
' TestComplete restores the settings and closes files. pioUserParameters is filled in PreInit and
' then read by Init, PreTest and TestComplete, so PreInit must run first. Each phase pairs its
' start trace with an end trace on every exit, rethrows WindowsApplicationException unchanged and
' wraps any other exception with that phase's error number.
Option Strict On
Option Explicit On
Option Infer Off 

Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component

Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools
Imports Microsoft.Office.Interop.Word

''' <summary>
''' Overrides the base Manager phases; each override returns the base result only after all of its
''' own steps succeed.
''' </summary>
Friend Class AU3x4304
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

#Region "Declarations"

#Region "Constantes, variables..."

    ''' <summary>
    ''' Holds the settings object returned by PreInit. Later phases pass it back to the helpers that
    ''' save and restore the document and application settings.
    ''' </summary>
    Private pioUserParameters As UserParameters

    ''' <summary>
    ''' Error numbers set on the WindowsApplicationException that wraps an unexpected failure, one
    ''' value per phase.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU3x4304_PreInit_Error = 2021355
        AU3x4304_Init_Error = 2021357
        AU3x4304_InitComplete_Error = 2021358
        AU3x4304_PreTest_Error = 2021360
        AU3x4304_Test_Error = 2021361
        AU3x4304_TestComplete_Error = 2021362
    End Enum

#End Region

#End Region 'Déclarations

#Region "Propriétés"

    Public Overrides ReadOnly Property Guid() As Guid 
        Get
        End Get
    End Property

''' <summary>
''' Reads the base field pioPaths through CType, so the getter throws InvalidCastException if the
''' stored object is not a Component.Paths. The setter stores any value unchecked.
''' </summary>
Protected Property Paths() As Component.Paths 
    Get
        Return CType(Me.pioPaths, Component.Paths)
    End Get
    Set
        Me.pioPaths = value
    End Set
End Property

#End Region 'Propriétés

#Region "Handler"



#End Region 'Handler

#Region "UAT"

Public Overrides Function PreInit() As ReadyState
    TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

    Try

        Dim myReturnState As ReadyState

#Region "Tests de préconditions..."

        ' A failed precondition returns its non-Ok state to the caller without throwing, and the
        ' folder cleanup below is skipped.
        myReturnState = My.Component.PreInit.isApplicationInstalled(Me.Resources)
        If Not myReturnState.ReadyState = ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Return myReturnState
        End If

#End Region 'Tests de préconditions...

#Region "Code d'initialisation"
        'Nettoyage du répertoire contenant le template
        FileSystem.EmptyTheFolder(Me.Paths.FullTemplatePath(Me.Resources))
        
        ' The helper is given the application process name along with the resources. The settings
        ' saved next are kept for the restore calls in TestComplete.
        My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)
        pioUserParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

#End Region 'Code d'initialisation

    Catch ex As WindowsApplicationException
        ' Exceptions already of the component's own type pass through with their original error
        ' number; only the end trace is added.
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Throw
    Catch ex As Exception
        ' Any other failure is logged and rethrown wrapped, keeping the original as the inner
        ' exception.
        Dim myNewException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
        myNewException.ErrorNumber = CInt(enuExceptionNumber.AU3x4304_PreInit_Error)
        Trace.TraceError("Error : " & myNewException.ToString)
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Throw myNewException
    End Try
    TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
    ' Reached only when every step above succeeded.
    Return MyBase.PreInit
End Function

Public Overrides Function Init() As ReadyState
    TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

    Dim myDocument As Document = Nothing
    Dim myFolderInfos As FolderInfos = Nothing
    Dim myFileInfos As FileInfos = Nothing
    Dim myFolderInfos2 As FolderInfos = Nothing

    Try
        'Copier les vierges
        myFolderInfos = New FolderInfos
        ' One file is copied from the source folder into the working folder, renamed from
        ' File_SourceName_1 to File_DestinationName_1.
        myFolderInfos.SourceFolder = Me.Paths.SourceFilePath
        myFolderInfos.DestinationFolder = Me.Paths(Me.Resources)
        myFileInfos = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
        myFolderInfos.FileInfosList.Add(myFileInfos)
        FileSystem.FileCopy(myFolderInfos)

        'Copier template vers répertoire Template
        myFolderInfos2 = New FolderInfos
        ' Unlike the first copy, no FileInfos entry is added to this list before FileCopy is
        ' called.
        myFolderInfos2.SourceFolder = Me.Paths.SourceFilePath
        myFolderInfos2.DestinationFolder = Me.Paths.FullTemplatePath(Me.Resources)
        FileSystem.FileCopy(myFolderInfos2)
    
        'Traitements
        With My.Component.ApplicationManager.Application
        ' Builds the same folder and destination-name path used by the copy above, so Word opens
        ' the freshly copied file. GetFullPath normalises any relative segments first.
        myDocument = .Documents.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(myFolderInfos.DestinationFolder, _
          Me.Resources.GetStringValue("File_DestinationName_1"))))
        myDocument.Activate()
        If Not myDocument Is Nothing Then
            My.Component.ApplicationManager.Application.ActiveWindow.WindowState = WdWindowState.wdWindowStateMaximize 'réactivation de la fenêtre de l'application après IsDocumentActive à false
        End If
    End With
        ' Relies on pioUserParameters having been filled by PreInit.
        My.Component.Init.SaveParamDocument(pioUserParameters)

        'Traitement facultatif
        My.Component.Init.FinalTasks(Me.Resources, Me.Paths)

    Catch ex As WindowsApplicationException
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Throw
    Catch ex As Exception
        Dim myNewException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
        myNewException.ErrorNumber = CInt(enuExceptionNumber.AU3x4304_Init_Error)
        Trace.TraceError("Error : " & myNewException.ToString)
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Throw myNewException
    Finally
        ' Only the local references are dropped, so the document stays open in Word for the later
        ' phases.
        myFolderInfos = Nothing
        myFileInfos = Nothing
        myFolderInfos2 = Nothing
        myDocument = Nothing
    End Try

    TraceHelp.FinTrace(Me.GetType.ToString, "Init")
    Return MyBase.Init
End Function

Public Overrides Function InitComplete() As ReadyState
    TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

    Try
        ' ActiveDocument raises an error in Word when no document is open, so the save is guarded
        ' by the document count.
        If My.Component.ApplicationManager.Application.Documents.Count > 0 Then My.Component.ApplicationManager.Application.ActiveDocument.Save()

    Catch ex As WindowsApplicationException
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Throw
    Catch ex As Exception
        Dim myNewException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
        myNewException.ErrorNumber = CInt(enuExceptionNumber.AU3x4304_InitComplete_Error)
        Trace.TraceError("Error : " & myNewException.ToString)
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Throw myNewException
    End Try

    TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
    Return MyBase.InitComplete
End Function

''' <summary>
''' Runs the checks in a fixed order. The first one that returns a non-Ok state ends the phase with
''' that state, and later checks never run.
''' </summary>
Public Overrides Function PreTest() As ReadyState
    TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

    Dim myDocument As Document = Nothing

    Try
        Dim myReturnState As ReadyState
        Dim myTextArray() As String = Nothing

#Region "Préconditions spécifiques"

        myReturnState = My.Component.PreTest.CommonTasks(Me.Resources)
        If Not myReturnState.ReadyState = ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Return myReturnState
        End If

        My.Component.ApplicationManager.Activate()
        ' Resolves the same file path that Init opened, so the check targets the working copy.
        myReturnState = My.Component.PreTest.GetDocument(Me.Resources, myDocument, System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths(Me.Resources), _
                      Me.Resources.GetStringValue("File_DestinationName_1"))))
        If Not myReturnState.ReadyState = ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Return myReturnState
        End If

        myReturnState = My.Component.PreTest.IsDocumentActive(Me.Resources, myDocument)
        If Not myReturnState.ReadyState = ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Return myReturnState
        End If

        ' Uses the settings saved in PreInit as input to the paragraph check.
        myReturnState = My.Component.PreTest.IsNumberparagraphOK(Me.Resources, myDocument, pioUserParameters)
        If Not myReturnState.ReadyState = ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Return myReturnState
        End If

            ' These two bookmark names are passed to the bookmark check.
            myTextArray = New String() {"e01", "s01"}
        myReturnState = My.Component.PreTest.IsBookmarkOK(Me.Resources, myDocument, myTextArray)
        If Not myReturnState.ReadyState = ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Return myReturnState
        End If
    
#End Region 'Préconditions spécifiques
    
#Region "Code de tests"

#End Region 'Code de tests

    Catch ex As WindowsApplicationException
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Throw
    Catch ex As Exception
        Dim myNewException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
        myNewException.ErrorNumber = CInt(enuExceptionNumber.AU3x4304_PreTest_Error)
        Trace.TraceError("Error : " & myNewException.ToString)
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Throw myNewException
    Finally
        ' Drops only the local reference; the document is not closed here.
        myDocument = Nothing
    End Try

    TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
    Return MyBase.PreTest
End Function

Public Overrides Function TestComplete() As ReadyState
    TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

    Try
        'Récupération de la liste des fichiers ouverts
        Dim myReturnState As ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)

        ' Handles a non-Ok result from CommonTasks. When that state is None, the files in the
        ' working and template folders are also closed. If that close fails, its own state is
        ' returned instead. For example, CommonTasks returning None and the close returning Ok
        ' gives None back to the caller.
        If Not myReturnState.ReadyState = ReadyState.EnuReadyState.Ok Then
            If myReturnState.ReadyState = ReadyState.EnuReadyState.None Then
                Dim result As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Resources), Me.Resources)
                If Not result.ReadyState = ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                    Return result
                End If
            End If
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Return myReturnState
        End If


        'résultat test créé OK
        '******************************************************************
         My.Component.TestComplete.RestoreParamDocument(pioUserParameters)
        ' Document settings are restored before the working file is closed, and application
        ' settings only after the other files are closed. The order follows the save order in
        ' PreInit and Init in reverse.
        My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)
        myReturnState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
        If Not myReturnState.ReadyState = ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Return myReturnState
        End If

        My.Component.TestComplete.RestoreParamApplication(pioUserParameters)
        ' This final close covers both the working folder and the template folder; a non-Ok result
        ' stops the phase before the base call.
        myReturnState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
        If Not myReturnState.ReadyState = ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Return myReturnState
        End If

    Catch ex As WindowsApplicationException
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Throw
    Catch ex As Exception
        Dim myNewException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
        myNewException.ErrorNumber = CInt(enuExceptionNumber.AU3x4304_TestComplete_Error)
        Trace.TraceError("Error : " & myNewException.ToString)
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Throw myNewException
    End Try

    TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
    ' Reached only when CommonTasks and both closing steps returned Ok.
    Return MyBase.TestComplete
End Function

#End Region 'UAT

End Class
