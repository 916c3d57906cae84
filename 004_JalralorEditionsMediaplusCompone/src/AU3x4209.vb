' Drives a Word-based assigned unit through the PreInit, Init, PreTest and TestComplete phases of
' the Manager base class. Each phase hands the real work to the My.Component helpers and, once its
' own steps succeed, returns the base class result. PreInit saves the user's Word application
' settings into pioUserParameters, and Init, PreTest and TestComplete later read them, so PreInit
' has to run first. Init copies the working file and opens it in Word, PreTest checks that open
' document before a test, and TestComplete restores the settings and closes the files. Every phase
' traces its entry and exit, rethrows WindowsApplicationException unchanged and wraps any other
' exception with a phase-specific error number.
#Region "Imports"

Option Explicit On
Option Strict On
Imports System.io
Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit
Imports Word = Microsoft.Office.Interop.Word

#End Region

Friend Class AU3x4209
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

#Region "Enums"

    ''' <summary>
    ''' Error numbers assigned to the wrapped exception in the catch blocks, so a logged failure
    ''' shows which phase or helper raised it.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU3x4209_PreInit_Error = 2021400

        AU3x4209_Init_Error = 2021401
        AU3x4209_InitComplete_Error = 2021402

        AU3x4209_PreTest_Error = 2021403
        AU3x4209_Test_Error = 2021404
        AU3x4209_TestComplete_Error = 2021406

        AU3x4209_IsFirstTab2CmModified_Error = 2021410
        AU3x4209_IsTextModified_Error = 2021413

        AU3x4209_CountTab_Error = 2022098
        AU3x4209_FindTabPosition_Error = 2022099
        AU3x4209_CheckTabPosition_Error = 2022100

    End Enum

#End Region

    ''create the variable to contain param of application (not the same as doc)
    Private pioUserParameters As AssignedUnits.Tools.UserParameters
    ''' <summary>
    ''' Reference text for the first range checked by IsTextModified; that method strips tab
    ''' characters from it and stores the stripped text back here.
    ''' </summary>
    Private sSignetA As String = ""
    ''' <summary>
    ''' Reference text for the second range, handled by IsTextModified the same way as sSignetA.
    ''' </summary>
    Private sSignetB As String = ""


    Public Sub New()
        MyBase.New()

    End Sub


    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get

    End Property

    ''' <summary>
    ''' Shadows the base Paths so callers get the Word component's Paths type; the getter casts the
    ''' inherited pioPaths field, so CType raises InvalidCastException if that field holds another
    ''' type.
    ''' </summary>
    Protected Shadows Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component.Paths
        Get
            Return CType(pioPaths, Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component.Paths)
        End Get
        Set(ByVal Value As Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component.Paths)
            pioPaths = Value
        End Set

    End Property

#Region "PreInit"

    Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        '  my generated code
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        ' The two catch blocks below follow the same pattern in every phase: a
        ' WindowsApplicationException already carries its error number and is rethrown as is, and
        ' anything else is wrapped with this phase's number and logged.
        Try
            ''step 1
            ''verify existance of application
            Dim ReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
            ReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            ' A non-Ok state from the installation check is returned at once, so on that call the
            ' template folder is not emptied and the user settings are not captured.
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return ReadyState
            End If


            ''empty the template directory
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))

            ''step 2
            ''call the application via sub CommonTasks
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            ''step 4
            ''call the param sub of the preinit
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)


        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As System.Exception
            Dim eAppExep As Common.Exceptions.WindowsApplicationException
            ' The original exception is kept as the inner exception, so its details survive the
            ' wrapping.
            eAppExep = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            eAppExep.ErrorNumber = AU3x4209.enuExceptionNumber.AU3x4209_PreInit_Error
            Trace.TraceError("Error : " & eAppExep.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw eAppExep
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every step above succeeded; the base class supplies the final
        ' ReadyState.
        Return MyBase.PreInit()
    End Function

#End Region

#Region "Init"

    Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim doc As Microsoft.Office.Interop.Word.Document = Nothing
        '  my generated code
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim oFiles As FileInfos
        Dim oFolders As FolderInfos
        Dim newFolders As FolderInfos
        Try
            ''step 1
            ''objects fileInfos, folders
            oFolders = New FolderInfos
            oFolders.SourceFolder = Paths.SourceFilePath
            ' The working copy goes to Paths(Resources) under the File_DestinationName_1 name, the
            ' same path PreTest rebuilds to find the document.
            oFolders.DestinationFolder = Paths(Resources)

            ''step 2
            'fileInfos sub routine
            oFiles = New FileInfos(CType(Resources, Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager).GetStringValue("File_SourceName_1"), CType(Resources, Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager).GetStringValue("File_DestinationName_1"))
            ' This one source and destination pair is the only entry in the list handed to
            ' FileCopy.
            oFolders.FileInfosList.Add(oFiles)
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(oFolders)


            ''step 4
            ''copy he file in template folder
            'Delclare the new FolderInfos template
            newFolders = New FolderInfos
            ' A second FolderInfos points at the template folder that PreInit emptied; no
            ' FileInfos are added to it before it is passed to FileCopy.
            newFolders.SourceFolder = Paths.SourceFilePath
            newFolders.DestinationFolder = Paths.FullTemplatePath(Resources)
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(newFolders)

            'open EPP file with word
            doc = My.Component.ApplicationManager.Application.Documents.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(oFolders.DestinationFolder, CType(Resources, Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager).GetStringValue("File_DestinationName_1"))))
            doc.Activate()
            If Not doc Is Nothing Then
                ' After Activate the opened document's window is Word's active window, so this
                ' maximizes that document.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMaximize
            End If


            ''step 6
            ''call the save param sub of the init to pass the doc in good parameters
            My.Component.Init.SaveParamDocument(pioUserParameters)


            ''step 7
            ''call final task
            My.Component.Init.FinalTasks(Resources, Paths)


        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As System.Exception
            Dim eAppExep As Common.Exceptions.WindowsApplicationException
            eAppExep = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            eAppExep.ErrorNumber = AU3x4209.enuExceptionNumber.AU3x4209_Init_Error
            Trace.TraceError("Error : " & eAppExep.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw eAppExep
        Finally
            '//release COM object
            oFolders = Nothing
            oFiles = Nothing
            newFolders = Nothing
            doc = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()
    End Function


#End Region

#Region "PreTest"

    Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim doc As Microsoft.Office.Interop.Word.Document = Nothing
        '  my generated code
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            ''step 1
            ''test if an application is open or not
            Dim ReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
            ' Each check below returns its ReadyState immediately when it is not Ok, so later
            ' checks run only after the earlier ones passed.
            ReadyState = My.Component.PreTest.CommonTasks(Resources)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            ''activate the application
            My.Component.ApplicationManager.Activate()

            ''step 2
            ''Get the doc object
            ReadyState = My.Component.PreTest.GetDocument(Resources, doc, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), CType(Resources, Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager).GetStringValue("File_DestinationName_1"))))
            ' GetDocument receives the full path of the working copy, built from Paths(Resources)
            ' and File_DestinationName_1 as in Init, and the later checks are given the same doc
            ' variable.
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            ''step 3
            ''Check if the opened document is in front of the other opened documents
            ReadyState = My.Component.PreTest.IsDocumentActive(Resources, doc)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            ''step 4
            ''check  fi parameters are good
            ReadyState = My.Component.PreTest.IsNumberparagraphOK(Resources, doc, pioUserParameters)
            ' The paragraph check is given pioUserParameters, the settings captured in PreInit.
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            ''step 5
            ''check if all bookmark in concern exist or recreate them
            Dim tBkm() As String = New String() {"e01", "s01", "s02", "t01"}
            ' The four bookmark names go to a single call, and its ReadyState ends PreTest when it
            ' is not Ok.
            ReadyState = My.Component.PreTest.IsBookmarkOK(Resources, doc, tBkm)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As System.Exception
            Dim eAppExep As Common.Exceptions.WindowsApplicationException
            eAppExep = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            eAppExep.ErrorNumber = AU3x4209.enuExceptionNumber.AU3x4209_PreTest_Error
            Trace.TraceError("Error : " & eAppExep.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw eAppExep
        Finally
            '//release COM object
            doc = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' Only reached when all checks returned Ok.
        Return MyBase.PreTest()
    End Function

#End Region

#Region "TestComplete"

    Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            ''step 1
            'test if the working file is opened or not
            Dim ReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
            ' When the working file check is not Ok, only the None state triggers closing the
            ' files in the working and template folders; if that close fails its state is returned
            ' instead, otherwise the original state is returned. Any other non-Ok state returns
            ' without closing anything.
            ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If ReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim CloseReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
                    CloseReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If CloseReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return CloseReadyState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ReadyState
            End If
            'restore word parameter on the working file
            My.Component.TestComplete.RestoreParamDocument(pioUserParameters)
            ' The document settings are restored from pioUserParameters while the working file is
            ' still open, then CloseWorkingFile is called.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ''step 2
            ''Close all opened files different from the files I treat
            ReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' On failure here the method returns before RestoreParamApplication, so the user's
            ' application settings are not restored on that path.
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ReadyState
            End If

            'restore the initials parameters of the application for the user
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            ' Final sweep over both the working and template folders, the same call used above for
            ' the None state.
            ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ReadyState
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As System.Exception
            Dim eAppExep As Common.Exceptions.WindowsApplicationException
            eAppExep = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            eAppExep.ErrorNumber = AU3x4209.enuExceptionNumber.AU3x4209_TestComplete_Error
            Trace.TraceError("Error : " & eAppExep.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw eAppExep
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function


#End Region

    ''' <summary>
    ''' Reports whether the text of two Word ranges differs from the reference strings sSignetA and
    ''' sSignetB. For each range, tabs are removed from both sides, then a leading part ending near
    ''' the Var_Word resource text and a trailing part starting at the first "(" are compared. The
    ''' first mismatch returns True, and False means all four comparisons matched.
    ''' </summary>
    Private Function IsTextModified( _
                ByVal Signet1 As Microsoft.Office.Interop.Word.Range, _
                ByVal Signet2 As Microsoft.Office.Interop.Word.Range) _
                As Boolean

        TraceHelp.DebutTrace(Me.GetType.ToString, "IsTextModified")
        Dim iStartPos As Integer

        Try
            Dim sTemp As String
            sTemp = Signet1.Text

            sTemp = sTemp.Replace(ChrW(9), "")
            ' Reassigning the field means the stored reference keeps its tab-free form for later
            ' calls.
            sSignetA = sSignetA.Replace(ChrW(9), "")

            '''mi-PC, 79, 0, 127)
            'La première caractéristique commence toujours par mi-PC,
            iStartPos = CInt(sSignetA.IndexOf(CType(Resources, Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager).GetStringValue("Var_Word")))
            ' The prefix length is iStartPos plus the Var_Word length minus one, with iStartPos
            ' found in the reference text and applied to both strings. For example, a 5-character
            ' Var_Word at index 3 compares the first 7 characters of each string. If Var_Word is
            ' not found, IndexOf gives -1 and the length is two less than that of Var_Word.
            If Left(sTemp, iStartPos + CType(Resources, Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager).GetStringValue("Var_Word").Length - 1) <> Left(sSignetA, iStartPos + CType(Resources, Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager).GetStringValue("Var_Word").Length - 1) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "IsTextModified", "True")
                Return True
            End If

            ' Adding one turns the zero-based index into the one-based position of the first "(",
            ' or 0 when there is none.
            iStartPos = sTemp.IndexOf("(") + 1
            ' Right takes Length - iStartPos + 1 characters, which is the tail starting at "(":
            ' for "ab(1, 2)" the "(" is at index 2, iStartPos is 3, and the 6-character tail "(1,
            ' 2)" is compared with the last 6 characters of the reference. With no "(" the count
            ' is Length + 1, so Right returns all of the range text, and the reference's last
            ' Length + 1 characters, or all of it if shorter.
            If Right(sTemp, sTemp.Length - iStartPos + 1) <> Right(sSignetA, sTemp.Length - iStartPos + 1) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "IsTextModified", "True")
                Return True
            End If

            sTemp = Signet2.Text
            sTemp = sTemp.Replace(ChrW(9), "")
            sSignetB = sSignetB.Replace(ChrW(9), "")

            ' Unlike the first range, the Var_Word position here is taken from the range text
            ' rather than from the reference string.
            iStartPos = sTemp.IndexOf(CType(Resources, Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager).GetStringValue("Var_Word"))

            If Left(sTemp, iStartPos + CType(Resources, Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager).GetStringValue("Var_Word").Length - 1) <> Left(sSignetB, iStartPos + CType(Resources, Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager).GetStringValue("Var_Word").Length - 1) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "IsTextModified", "True")
                Return True
            End If

            iStartPos = CInt(sTemp.IndexOf("(")) + 1
            ' Same tail comparison as for the first range, using the second range's length and "("
            ' position against sSignetB.
            If Right(sTemp, sTemp.Length - iStartPos + 1) <> Right(sSignetB, sTemp.Length - iStartPos + 1) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "IsTextModified", "True")
                Return True
            End If

            TraceHelp.FinTrace(Me.GetType.ToString, "IsTextModified", "False")
            ' Reached only when both the prefix and the tail of both ranges matched their
            ' references.
            Return False

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "IsTextModified")
            Throw

        Catch ex As System.Exception
            Dim eAppExp As Common.Exceptions.WindowsApplicationException
            ' Any other failure, such as a null range, is wrapped with the IsTextModified error
            ' number.
            eAppExp = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de vérification de la fonction IsTextModified du point : " & Me.GetType.ToString, ex)
            eAppExp.ErrorNumber = AU3x4209.enuExceptionNumber.AU3x4209_IsTextModified_Error
            Trace.TraceError("Error : " & eAppExp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "IsTextModified")
            Throw eAppExp
        End Try


    End Function

End Class
