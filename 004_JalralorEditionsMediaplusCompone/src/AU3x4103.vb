' An assigned unit for a Word exercise that runs through overridden lifecycle phases. PreInit
' checks the application, empties the template folder and saves user parameters. Init copies one
' source file into the working folder and applies document parameters. InitComplete hides rulers
' and saves. PreTest activates the application. Test grades whether the expected document is open,
' active and holds a bookmark. TestComplete restores the saved parameters and closes files. The
' parameters saved in PreInit live in a field that Init and TestComplete reuse, so PreInit must
' run first. Each phase rethrows WindowsApplicationException as is and wraps any other error in
' one carrying that phase's number.
Option Explicit On
Option Strict On
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools.TraceHelp
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools
Imports Jalralor.Editions.Common.Exceptions
Imports MsWord = Microsoft.Office.Interop.Word
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component

Class AU3x4103
    Inherits V1.AssignedUnit.Manager

    ''' <summary>
    ''' Set only by PreInit from SaveParamApplication, then read by Init and TestComplete; it stays
    ''' Nothing if PreInit returned early or threw, and those later phases receive that Nothing.
    ''' </summary>
    Private pioUserParameters As UserParameters
    Public Sub New()
        MyBase.New()
    End Sub


    ''' <summary>
    ''' One error number per phase, consecutive from 2021145 for PreInit to 2021150 for
    ''' TestComplete, copied into ErrorNumber of the wrapping exception; changing a value changes
    ''' the code callers see for that phase.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU3x4103_PreInit_Error = 2021145
        AU3x4103_Init_Error = 2021146
        AU3x4103_InitComplete_Error = 2021147
        AU3x4103_PreTest_Error = 2021148
        AU3x4103_Test_Error = 2021149
        AU3x4103_TestComplete_Error = 2021150
    End Enum
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property
    ''' <summary>
    ''' Overloads the base Paths to expose pioPaths as Component.Paths; the CType in the getter
    ''' throws InvalidCastException on first use if pioPaths holds another type.
    ''' </summary>
    Protected Overloads Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim lioReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = _
              My.Component.PreInit.isApplicationInstalled(Me.Resources)
            ' Any state other than Ok is returned unchanged, skipping folder cleanup and the
            ' parameter save, so pioUserParameters is not filled on this path.
            If lioReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreInit")
                Return lioReadyState
            End If

            ' Reached only after the installation check passed; cleanup of the template folder,
            ' the common tasks and the parameter save then run in that order.
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Me.Paths.FullTemplatePath(Me.Resources))
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)
        Catch ex As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As System.Exception
            ' Any other failure is wrapped with the French message, this phase's number and the
            ' original as inner exception, logged through Trace.TraceError, then thrown.
            Dim WAEx As WindowsApplicationException
            WAEx = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & _
                                                   Me.GetType.ToString, _
                                                   ex)

            WAEx.ErrorNumber = CType(enuExceptionNumber.AU3x4103_PreInit_Error, Integer)
            Trace.TraceError("Error : " & WAEx.ToString)
            FinTrace(Me.GetType.ToString, "PreInit")
            Throw WAEx
        End Try
        FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every step succeeded; the base class supplies the final ready state.
        Return MyBase.PreInit()
    End Function
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim lioFileInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos = Nothing
        Dim lioFolderInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos = Nothing

        DebutTrace(Me.GetType.ToString, "Init")
        Try

            ' Builds a one-file copy job: the source folder comes from SourceFilePath, the
            ' destination folder from Paths indexed by the resources, and both file names from
            ' resource keys.
            lioFolderInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos()
            lioFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            lioFolderInfos.DestinationFolder = Me.Paths(Me.Resources)

            ' The destination folder and File_DestinationName_1 used here are combined again in
            ' Test to form the path the graded document must have.
            lioFileInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos(CType(Me.Resources, V1.ResourceManager).GetStringValue("File_SourceName_1"), CType(Me.Resources, V1.ResourceManager).GetStringValue("File_DestinationName_1"))
            lioFolderInfos.FileInfosList.Add(lioFileInfos)

            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(lioFolderInfos)

            ' Uses the parameters saved in PreInit, so calling Init without a prior successful
            ' PreInit passes Nothing.
            My.Component.Init.SaveParamDocument(pioUserParameters)

            My.Component.Init.FinalTasks(Me.Resources, Me.Paths)
        Catch ex As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As System.Exception
            Dim WAEx As WindowsApplicationException
            WAEx = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & _
                                                   Me.GetType.ToString, _
                                                   ex)

            WAEx.ErrorNumber = CType(enuExceptionNumber.AU3x4103_Init_Error, Integer)
            Trace.TraceError("Error : " & WAEx.ToString)
            FinTrace(Me.GetType.ToString, "Init")
            Throw WAEx
        Finally
            ' remettre à niveau toutes les variables qui ont été utilisées
            lioFolderInfos = Nothing
            lioFileInfos = Nothing
        End Try
        FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Dim lodoc As MsWord.Document = Nothing

        DebutTrace(Me.GetType.ToString, "InitComplete")
        Try

            ' The Count guard skips both the loop and the Save when Word has no open documents,
            ' since ActiveDocument is unavailable with none open.
            If My.Component.ApplicationManager.Application.Documents.Count > 0 Then
                For Each lodoc In My.Component.ApplicationManager.Application.Documents
                    ' Rulers are turned off in the active pane of every open document, but only
                    ' the active document is saved afterwards.
                    lodoc.ActiveWindow.ActivePane.DisplayRulers = False
                Next
                My.Component.ApplicationManager.Application.ActiveDocument.Save()
            End If
        Catch ex As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As System.Exception
            Dim WAEx As WindowsApplicationException
            WAEx = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & _
                                                   Me.GetType.ToString, _
                                                   ex)

            WAEx.ErrorNumber = CType(enuExceptionNumber.AU3x4103_InitComplete_Error, Integer)
            Trace.TraceError("Error : " & WAEx.ToString)
            FinTrace(Me.GetType.ToString, "InitComplete")
            Throw WAEx
        Finally
            lodoc = Nothing
        End Try
        FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            Dim lioReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            ' A non-Ok state from the common tasks is returned unchanged and the application is
            ' not activated.
            If lioReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return lioReadyState
            End If
            My.Component.ApplicationManager.Activate()

        Catch ex As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As System.Exception
            Dim WAEx As WindowsApplicationException
            WAEx = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & _
                                                    Me.GetType.ToString, _
                                                    ex)
            WAEx.ErrorNumber = CType(enuExceptionNumber.AU3x4103_PreTest_Error, Integer)
            Trace.TraceError("Error " & WAEx.ToString)
            FinTrace(Me.GetType.ToString, "PreTest")
            Throw WAEx
        End Try
        FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function
    ''' <summary>
    ''' Result is always replaced with a new instance, then four checks run in order; a failure sets
    ''' score 0 with one of messages A to D and still returns an Ok ready state, so a wrong answer
    ''' is a graded outcome, not a phase error.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim lodoc As MsWord.Document = Nothing
        Dim lsFilePath As String = ""

        DebutTrace(Me.GetType.ToString, "Test")
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
        Try

            lodoc = getDocument(Me.Resources)
            ' Response A: no open document has a name ending with the expected destination name.
            If lodoc Is Nothing Then
                result.Score = 0
                result.Message = CType(Me.Resources, V1.ResourceManager).GetStringValue("Html_Response_A")
                FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Expected path is the full path of the destination folder joined with the destination
            ' name; for folder D and name N it is D\N, resolved to an absolute path.
            lsFilePath = System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths(Me.Resources), CType(Me.Resources, V1.ResourceManager).GetStringValue("File_DestinationName_1")))
            ' Response B: the matched document lives elsewhere; both sides are lowercased so case
            ' differences are ignored. Because getDocument matches by suffix, a document named xN
            ' for name N is found there but fails here.
            If lodoc.FullName.ToLower <> lsFilePath.ToLower Then
                result.Score = 0
                result.Message = CType(Me.Resources, V1.ResourceManager).GetStringValue("Html_Response_B")
                FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Response C: the expected document is open but another document is active.
            If My.Component.ApplicationManager.Application.ActiveDocument.FullName.ToLower <> lsFilePath.ToLower Then
                result.Score = 0
                result.Message = CType(Me.Resources, V1.ResourceManager).GetStringValue("Html_Response_C")
                FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' Response D: the active document, already known to be the expected file, has no
            ' bookmark named e01.
            If Not (My.Component.ApplicationManager.Application.ActiveDocument.Bookmarks.Exists("e01")) Then
                result.Score = 0
                result.Message = CType(Me.Resources, V1.ResourceManager).GetStringValue("Html_Response_D")
                FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Score 100 and the well-done message are set only when all four checks pass.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As System.Exception
            Dim WAEx As WindowsApplicationException
            WAEx = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & _
            Me.GetType.ToString, _
                                                   ex)

            WAEx.ErrorNumber = CType(enuExceptionNumber.AU3x4103_Test_Error, Integer)
            Trace.TraceError("Error : " & WAEx.ToString)
            FinTrace(Me.GetType.ToString, "Test")
            Throw WAEx
        Finally
            lodoc = Nothing
        End Try

        FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function


    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            Dim lioReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            ' When the common tasks report a non-Ok state, the normal restore sequence is skipped
            ' entirely.
            If lioReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' Only for the None state, a close of all files in the working and template
                ' folders is attempted first; if that close is not Ok its state is returned,
                ' otherwise the original None state is.
                If lioReadyState.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim lioReadyState2 As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
                    lioReadyState2 = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)

                    If lioReadyState2.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        FinTrace(Me.GetType.ToString, "TestComplete")
                        Return lioReadyState2
                    End If
                End If
                FinTrace(Me.GetType.ToString, "TestComplete")
                Return lioReadyState
            End If


            ' The cleanup runs document restore, closing working file 1, closing other files,
            ' application restore and folder close in that order.
            My.Component.TestComplete.RestoreParamDocument(pioUserParameters)

            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            ' A non-Ok state here returns before RestoreParamApplication, so the application
            ' parameters saved in PreInit are not restored on this path.
            lioReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)

            If lioReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "TestComplete")
                Return lioReadyState

            End If

            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            ' Same folder pair as the recovery path above: the working folder and the full
            ' template path.
            lioReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
            If lioReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "TestComplete")
                Return lioReadyState

            End If

        Catch ex As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As System.Exception
            Dim WAEx As WindowsApplicationException
            WAEx = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & _
                                                   Me.GetType.ToString, _
                                                   ex)

            WAEx.ErrorNumber = CType(enuExceptionNumber.AU3x4103_TestComplete_Error, Integer)
            Trace.TraceError("Error : " & WAEx.ToString)
            FinTrace(Me.GetType.ToString, "TestComplete")
            Throw WAEx

        End Try
        FinTrace(Me.GetType.ToString, "TestComplete")
        ' Reached only when every cleanup step returned Ok.
        Return MyBase.TestComplete()
    End Function

    ''' <summary>
    ''' Returns the first open document whose lowercased name ends with the lowercased destination
    ''' name, or Nothing. The name comes from Me.Resources, not from lioResources. Any exception
    ''' during the scan is swallowed, so the caller then gets Nothing unless a match was already
    ''' stored, and Test grades that as response A.
    ''' </summary>
    Private Function getDocument(ByVal lioResources As V1.ResourceManager) As MsWord.Document
        Dim lodoc As MsWord.Document = Nothing
        DebutTrace(Me.GetType.ToString, "getDocument")
        Try
            For Each lodocItem As MsWord.Document In My.Component.ApplicationManager.Application.Documents
                If lodocItem.Name.ToLower.EndsWith(CType(Me.Resources, V1.ResourceManager).GetStringValue("File_DestinationName_1").ToLower) Then
                    lodoc = lodocItem
                    Exit For
                End If
            Next
            ' The Ok trace is written only when the scan completes; the trace below is written on
            ' every path.
            FinTrace(Me.GetType.ToString, "getDocument", "Ok")
        Catch ex As System.Exception

        End Try
        FinTrace(Me.GetType.ToString(), "getDocument", "odoc")
        Return lodoc
    End Function

End Class
