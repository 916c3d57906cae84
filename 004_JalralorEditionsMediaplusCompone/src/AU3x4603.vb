' Runs one Word exercise through the base manager's lifecycle phases in a fixed order. PreInit
' checks that Word is installed, empties the template folder and saves the user's Word settings in
' pioUserParameters. Init copies the exercise files, opens the working document and saves document
' settings. InitComplete and PreTest prepare the document and validate it. TestComplete restores
' both sets of settings, closes the files and deletes the copies. Each phase stops at the first
' non-Ok ReadyState, rethrows WindowsApplicationException unchanged and wraps any other exception
' with that phase's enuExceptionNumber.
Imports System.IO

Imports Jalralor.Editions.Common.Exceptions
Imports JALRALOR_ = Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports JALRALORBase = Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools
Imports WORD = Microsoft.Office.Interop.Word

''' Mar 24, 2009
''' Le 18/12/2009 effacement des fichiers dans les dossiers Jalralor
Partial Friend Class AU3x4603
    Inherits JALRALORBase.V1.AssignedUnit.Manager

#Region "Enums"
    ''' Mar 23, 2009
    Friend Enum enuExceptionNumber

        ''' <summary>
        ''' Consecutive error codes, one per phase, placed in
        ''' WindowsApplicationException.ErrorNumber when a phase wraps an unexpected exception so
        ''' the failing phase can be identified from the number alone.
        ''' </summary>
        AU3x4603_PreInit_Error = 2021621

        AU3x4603_Init_Error = 2021622

        AU3x4603_InitComplete_Error = 2021623

        AU3x4603_PreTest_Error = 2021624

        AU3x4603_Test_Error = 2021625

        AU3x4603_TestComplete_Error = 2021626

        AU3x4603_isEllipseOk_Error = 2021627


    End Enum
#End Region

#Region "Properties"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property
#End Region

#Region "Properties"

    ''' <summary>
    ''' The setter stores into pioPaths and the getter casts it back with CType, so the class uses
    ''' the Word-specific Paths members (SourceFilePath, FullTemplatePath and the Resources-indexed
    ''' default); the cast fails if pioPaths holds an object not convertible to Paths.
    ''' </summary>
    Protected Property Paths() As Paths
        Set(ByVal value As Paths)
            pioPaths = value
        End Set
        Get
            Return CType(pioPaths, Paths)
        End Get
    End Property

#End Region

#Region "Methods"

    ''' Mar 23, 2009
    ''' Le 18/12/2009 effacement des fichiers dans les dossiers Jalralor
    Private pioUserParameters As Tools.UserParameters

    ''' Mar 23, 2009
    Public Overrides Function PreInit() As JALRALORBase.AssignedUnit.ReadyState

        ' Every exit path of each phase, whether early return, rethrow or normal end, calls
        ' FinTrace exactly once to match this DebutTrace.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            Dim poRdState As JALRALORBase.AssignedUnit.ReadyState
            poRdState = My.Component.PreInit.isApplicationInstalled(Resources)

            ' When Word is not installed, that state is returned as is and MyBase.PreInit is
            ' skipped, so no later setup runs.
            If poRdState.ReadyState <> JALRALORBase.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return poRdState
            End If

            ' Emptying the template folder first means Init's second copy starts from an empty
            ' folder rather than from files left by an earlier run.
            JALRALORBase.Component.FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))

            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            ' These saved application settings are shared state: Init passes them to
            ' SaveParamDocument and TestComplete restores them, so PreInit must succeed before
            ' either phase runs, or the field is still Nothing.
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' A bare Throw keeps the original stack trace and ErrorNumber instead of replacing
            ' them with the PreInit code below.
            Throw
        Catch ex As Exception
            Dim myex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            myex.ErrorNumber = enuExceptionNumber.AU3x4603_PreInit_Error
            Trace.TraceError("Error : " & myex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw myex
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base result is reached only after every step above succeeded.
        Return MyBase.PreInit()

    End Function

    ''' Mar 23, 2009
    Public Overrides Function Init() As JALRALORBase.AssignedUnit.ReadyState

        Dim ofiInfos As JALRALORBase.Component.FileInfos
        Dim poFolderInfos As JALRALORBase.Component.FolderInfos
        Dim poFolderInfos2 As JALRALORBase.Component.FolderInfos
        Dim oDoc As Microsoft.Office.Interop.Word.Document = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try

            ' The first copy carries exactly one file from the source folder to Paths(Resources),
            ' renamed from File_SourceName_1 to File_DestinationName_1; that renamed copy is the
            ' working document.
            poFolderInfos = New JALRALORBase.Component.FolderInfos
            poFolderInfos.SourceFolder = Paths.SourceFilePath
            poFolderInfos.DestinationFolder = Paths(Resources)
            ofiInfos = New JALRALORBase.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            poFolderInfos.FileInfosList.Add(ofiInfos)
            JALRALORBase.Component.FileSystem.FileCopy(poFolderInfos)

            ' The second copy targets the template folder emptied in PreInit and adds no FileInfos
            ' entry, so what it copies is left to FileCopy's handling of an empty list.
            poFolderInfos2 = New JALRALORBase.Component.FolderInfos
            poFolderInfos2.SourceFolder = Paths.SourceFilePath
            poFolderInfos2.DestinationFolder = Paths.FullTemplatePath(Resources)
            JALRALORBase.Component.FileSystem.FileCopy(poFolderInfos2)

            ' The path is built from the same destination folder and File_DestinationName_1 as the
            ' first copy, and PreTest rebuilds this path to find the open document again.
            oDoc = My.Component.ApplicationManager.Application.Documents.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(poFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            oDoc.Activate()

            If Not oDoc Is Nothing Then

                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMaximize

            End If

            My.Component.Init.SaveParamDocument(pioUserParameters)
            My.Component.Init.FinalTasks(Resources, Paths)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim myex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            myex.ErrorNumber = enuExceptionNumber.AU3x4603_Init_Error
            Trace.TraceError("Error : " & myex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw myex
        Finally
            ' Clearing these variables only drops the local references; the document stays open in
            ' Word for the following phases.
            poFolderInfos = Nothing
            ofiInfos = Nothing
            poFolderInfos2 = Nothing
            oDoc = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()

    End Function

    ''' Mar 23, 2009
    Public Overrides Function InitComplete() As JALRALORBase.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            ' The count check keeps ActiveWindow and ActiveDocument from being used when no
            ' document is open; otherwise the active document is switched to print layout and
            ' saved.
            If My.Component.ApplicationManager.Application.Documents.Count > 0 Then
                My.Component.ApplicationManager.Application.ActiveWindow.View.Type = Microsoft.Office.Interop.Word.WdViewType.wdPrintView
                My.Component.ApplicationManager.Application.ActiveDocument.Save()
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim myex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            myex.ErrorNumber = enuExceptionNumber.AU3x4603_InitComplete_Error
            Trace.TraceError("Error : " & myex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw myex
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function

    ''' Mar 23, 2009
    Public Overrides Function PreTest() As JALRALORBase.AssignedUnit.ReadyState

        Dim oDoc As Microsoft.Office.Interop.Word.Document = Nothing
        Dim poRdState As JALRALORBase.AssignedUnit.ReadyState

        Dim pstrBookmarksList() As String

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            ' The checks run in order and the first non-Ok state is returned; the document-based
            ' checks come after GetDocument because they all receive oDoc.
            poRdState = My.Component.PreTest.CommonTasks(Resources)
            If poRdState.ReadyState <> JALRALORBase.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return poRdState
            End If

            My.Component.ApplicationManager.Activate()

            ' oDoc starts as Nothing and is passed with the working-file path that Init opened, so
            ' IsDocumentActive and the later checks see the document GetDocument resolved.
            poRdState = My.Component.PreTest.GetDocument(Resources, oDoc, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If poRdState.ReadyState <> JALRALORBase.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return poRdState
            End If

            poRdState = My.Component.PreTest.IsDocumentActive(Resources, oDoc)
            If poRdState.ReadyState <> JALRALORBase.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return poRdState
            End If

            ' Ne pas oublier de renumeroter la reference du signet de la barrière d'accroche (signet e01)
            ReDim pstrBookmarksList(0)
            ' ReDim(0) gives a one-slot array, so only the single bookmark e01 is checked.
            pstrBookmarksList(0) = "e01"

            poRdState = My.Component.PreTest.IsBookmarkOK(Resources, oDoc, pstrBookmarksList)
            If poRdState.ReadyState <> JALRALORBase.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return poRdState
            End If

            poRdState = My.Component.PreTest.isShapesOk(Resources, oDoc)
            If poRdState.ReadyState <> JALRALORBase.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return poRdState
            End If

            ' isEllipseOk is this class's own check and runs last, only when the bookmark and
            ' shape checks have passed.
            poRdState = isEllipseOk(oDoc)
            If poRdState.ReadyState <> JALRALORBase.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return poRdState
            End If


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim myex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            myex.ErrorNumber = enuExceptionNumber.AU3x4603_PreTest_Error
            Trace.TraceError("Error : " & myex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw myex
        Finally
            ' Drops the local reference to the document without closing it.
            oDoc = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()

    End Function

#End Region

#Region "Methods"

    ''' Mar 23, 2009
    Public Overrides Function TestComplete() As JALRALORBase.AssignedUnit.ReadyState

        Dim poRdState As JALRALORBase.AssignedUnit.ReadyState = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            poRdState = My.Component.TestComplete.CommonTasks(Resources)

            ' Non-Ok states split into two cases. With None, the copied files are deleted and None
            ' is returned, unless the deletion itself reports non-Ok, in which case that state is
            ' returned. Any other non-Ok state returns at once, with no cleanup and no settings
            ' restored.
            If poRdState.ReadyState <> JALRALORBase.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                If poRdState.ReadyState = JALRALORBase.AssignedUnit.ReadyState.EnuReadyState.None Then

                    ' Effacer les fichiers créés par le plug-in dans les dossiers Jalralor
                    Dim poRdStateFiles As JALRALORBase.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If poRdStateFiles.ReadyState <> JALRALORBase.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return poRdStateFiles
                    End If

                End If

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return poRdState
            End If

            ' The document settings are restored while the working file is still open, before
            ' CloseWorkingFile closes it without saving.
            My.Component.TestComplete.RestoreParamDocument(pioUserParameters)

            ' ICI LE FICHIER DE TRAVAIL N'EST PAS ENREGISTRE, on le ferme sans enregistrer.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' A non-Ok result here returns before the application settings are restored and before
            ' the copied files are deleted.
            poRdState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If poRdState.ReadyState <> JALRALORBase.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return poRdState
            End If

            ' The application settings are restored only after the working file and the other
            ' files are closed, reversing the order in which PreInit and Init saved them.
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            ' Effacer les fichiers créés par le plug-in dans les dossiers Jalralor
            poRdState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            ' Deletion runs last, once nothing is open. Its non-Ok state is returned instead of
            ' MyBase.TestComplete.
            If poRdState.ReadyState <> JALRALORBase.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return poRdState
            End If


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim myex As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            myex.ErrorNumber = enuExceptionNumber.AU3x4603_TestComplete_Error
            Trace.TraceError("Error : " & myex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw myex
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()

    End Function
#End Region

End Class
