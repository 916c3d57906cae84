' Drives a Word exercise through its plug-in lifecycle and grades whether the user added exactly
' one text comment on the expected passage. PreInit checks that Word is installed, clears the
' template folder and saves the user's application settings. Init copies the exercise file into
' the working folder and the template folder, opens and activates the copy, and prepares it.
' PreTest confirms that this copy is open, active and has its required bookmark. Test scores the
' active document's comments. TestComplete restores the saved settings and closes files. The
' settings saved in PreInit are kept in a field, so PreInit must run before Init and TestComplete.
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Microsoft.Office.Interop
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component

#Region " Class Definition "
''' <summary>
''' Each override traces entry and exit. It turns any unexpected exception into a
''' WindowsApplicationException carrying its own number from enuExceptionNumber, and rethrows a
''' WindowsApplicationException unchanged so the number it already has is kept.
''' </summary>
Friend Class AU3x4903
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

#End Region

#Region " Class Variables "

    ''' <summary>
    ''' Filled by SaveParamApplication in PreInit, then passed to SaveParamDocument in Init and to
    ''' both restore calls in TestComplete; if PreInit returns early before the save, it stays
    ''' Nothing.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

#End Region

#Region " Properties "

    ''' <summary>
    ''' Which Get body is compiled depends on the PocketPC conditional constant: that build returns
    ''' a fixed identifier, and other builds return Nothing.
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
#If PocketPC Then
        Get

            Return New Guid("D340D7FF-2BF1-4e23-AD46-96EE15810C09")

        End Get
#Else
        Get

            Return Nothing 'AU Location

        End Get
#End If
    End Property

    'This is required for the implementation of the "New()" that doesn't gets included to the Mediaplus Class
    Protected Property Paths() As Paths
        Get
            ' Paths is used two ways below: as an object whose members are read (SourceFilePath,
            ' FullTemplatePath), and with Resources as an argument, Paths(Me.Resources), which
            ' returns the working folder the exercise copy is written to and later opened from.
            Return Me.pioPaths
        End Get
        Set(ByVal value As Paths)
            Me.pioPaths = value
        End Set
    End Property

#End Region

#Region " Methods "

#Region " PreInit "

    Public Overrides Function PreInit() As ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try

            Dim PreInitReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
            ' A non-Ok state is handed back at once, before any folder is emptied or settings are
            ' saved.
            PreInitReadyState = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            If PreInitReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return PreInitReadyState
            End If
            ' Clearing the template folder here means the copy made in Init lands in an empty
            ' folder, not beside files left by an earlier run.
            Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Me.Paths.FullTemplatePath(Me.Resources))
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)
            ' These saved settings are what TestComplete restores through RestoreParamApplication.
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

        Catch exp As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As System.Exception

            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU3x4903_PreInit_Error
            Trace.TraceError("Error : " & oEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw oEx
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base result is returned only after every local step has succeeded.
        Return MyBase.PreInit()

    End Function

#End Region

#Region " Init "

    Public Overrides Function Init() As ReadyState
        Dim myWordDoc As Microsoft.Office.Interop.Word.Document = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim SaveFiles As Client.Plugin.Base.Component.FileInfos
        Dim SaveEnoncecFolderInfos, templateEnonceFolderInfos As Client.Plugin.Base.Component.FolderInfos

        Try

            ' The inner Try wraps errors and the outer Finally releases the folder, file and
            ' document references whether Init succeeds or throws.
            Try

                '----------------------------------------------------------------
                ' Copy des ref_slides dans le dossier Enoncec de la question 
                '----------------------------------------------------------------
                SaveEnoncecFolderInfos = New Client.Plugin.Base.Component.FolderInfos
                ' The source file named by File_SourceName_1 is copied into the working folder
                ' under the name File_DestinationName_1; PreTest later looks for the document at
                ' this same folder and name.
                SaveEnoncecFolderInfos.SourceFolder = Me.Paths.SourceFilePath
                SaveEnoncecFolderInfos.DestinationFolder = Me.Paths(Me.Resources)
                SaveFiles = New Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
                SaveEnoncecFolderInfos.FileInfosList.Add(SaveFiles)
                Client.Plugin.Base.Component.FileSystem.FileCopy(SaveEnoncecFolderInfos)

                ' Unlike the first copy, no FileInfos entry is added to this folder pair before
                ' FileCopy is called.
                templateEnonceFolderInfos = New Client.Plugin.Base.Component.FolderInfos
                templateEnonceFolderInfos.SourceFolder = Me.Paths.SourceFilePath
                templateEnonceFolderInfos.DestinationFolder = Me.Paths.FullTemplatePath(Me.Resources)
                Client.Plugin.Base.Component.FileSystem.FileCopy(templateEnonceFolderInfos)


                'Open the document in the enonce folder
                myWordDoc = My.Component.ApplicationManager.Application.Documents.Open(IO.Path.GetFullPath(IO.Path.Combine(SaveEnoncecFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
                ' Activate is only called when Open returned a document.
                If Not myWordDoc Is Nothing Then
                    myWordDoc.Activate()
                End If

                'Sauvegarde des paramètres
                My.Component.Init.SaveParamDocument(pioUserParameters)

                'Tasks to make document approriate and save it
                ' ( et protection du document a forcer si besoin)
                My.Component.Init.FinalTasks(Resources, Me.Paths)

            Catch exp As WindowsApplicationException
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Throw
            Catch ex As System.Exception

                Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
                oEx.ErrorNumber = enuExceptionNumber.AU3x4903_Init_Error
                Trace.TraceError("Error : " & oEx.ToString)
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Throw oEx
            End Try

        Finally
            SaveEnoncecFolderInfos = Nothing
            SaveFiles = Nothing
            templateEnonceFolderInfos = Nothing
            myWordDoc = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init

    End Function

#End Region

#Region " InitComplete "

    Public Overrides Function InitComplete() As ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            ' The count check guards the ActiveDocument call, which Word does not allow when no
            ' document is open.
            If (My.Component.ApplicationManager.Application.Documents.Count > 0) Then
                'Saves opened and active document
                My.Component.ApplicationManager.Application.ActiveDocument.Save()
            End If

        Catch exp As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As System.Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU3x4903_InitComplete_Error
            Trace.TraceError("Error : " & oEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw oEx
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete

    End Function

#End Region

#Region " Pretest "

    Public Overrides Function PreTest() As ReadyState

        Dim myWordDoc As Microsoft.Office.Interop.Word.Document = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            Dim tabbm() As String
            Dim ReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

            ' Each check below returns the first non-Ok state it gets, so later checks run only
            ' when earlier ones pass.
            ReadyState = My.Component.PreTest.CommonTasks(Resources)
            If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            'activating the unit application
            My.Component.ApplicationManager.Activate()

            'Trying to open the document in sollution folder
            ReadyState = My.Component.PreTest.GetDocument(Me.Resources, myWordDoc, IO.Path.GetFullPath(IO.Path.Combine(Paths(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
            If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            'Test if the doc is actually the active document
            ReadyState = My.Component.PreTest.IsDocumentActive(Me.Resources, myWordDoc)
            If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            'Test if the pre-required bookmarks exists
            tabbm = {"e01"}
            ReadyState = My.Component.PreTest.IsBookmarkOK(Me.Resources, myWordDoc, tabbm)
            If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

        Catch exp As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As System.Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU3x4903_PreTest_Error
            Trace.TraceError("Error : " & oEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw oEx
        Finally
            myWordDoc = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest

    End Function

#End Region

#Region " Test "

    ''' <summary>
    ''' A wrong answer is not an error: every failing branch sets Score to 0 with a response message
    ''' and still returns an Ok state, and only exceptions signal a failure of the test itself.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState

        Dim myWordDoc As Microsoft.Office.Interop.Word.Document = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        Dim tmpCnt As Integer

        Dim comText As String = ""

        myWordDoc = My.Component.ApplicationManager.Application.ActiveDocument

        Try

            ' The checks run in order and the first one that fails decides the message: no comment
            ' gives Html_Response_A, more than one gives Html_Response_B, and an empty or picture
            ' comment gives Html_Response_C.
            tmpCnt = myWordDoc.Comments.Count


            If tmpCnt = 0 Then

                'No comment
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            If tmpCnt > 1 Then
                'Too many comments 
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                'Too many comments
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Word collections start at index 1, so this is the only comment once the count is
            ' known to be exactly 1.
            comText = myWordDoc.Comments(1).Range.Text
            If comText Is Nothing Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                'No comment
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' A comment that contains an inline picture is graded like an empty one.
            If myWordDoc.Comments(1).Range.InlineShapes.Count <> 0 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                'No comment
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Paragraph marks and non-breaking spaces (Chr(160)) are removed before the emptiness
            ' check. For example, vbCr & Chr(160) & " " becomes " ", trims to "", and gets
            ' Html_Response_C.
            comText = comText.Replace(vbCr, "")
            comText = comText.Replace(Chr(160), "")

            If comText.Trim = "" Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                'No comment
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' Scope is the document text the comment is attached to, not the comment text. Only
            ' trailing whitespace is trimmed, so "abc " matches a Var_CommentText of "abc" but "
            ' abc" does not.
            If myWordDoc.Comments(1).Scope.Text.TrimEnd <> Me.Resources.GetStringValue("Var_CommentText") Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_D")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Full marks are given only when all the checks above pass.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch exp As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As System.Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU3x4903_Test_Error
            Trace.TraceError("Error : " & oEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw oEx
        Finally
            myWordDoc = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

#End Region

#Region " TestComplete "

    Public Overrides Function TestComplete() As ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            Dim ReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

            ' A non-Ok state here makes the method return early, without restoring any settings.
            ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' When the state is None, the method tries to close all files in the working and
                ' template folders. It returns that close state if it is not Ok; otherwise it
                ' falls through and still returns the original None state.
                If ReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    'warning, this is expected for the component ApplicationRecoveryManager only
                    'retrying by closing all files in the Jalralor folder (Sources & Template)
                    Dim CloseReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
                    If CloseReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return CloseReadyState
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ReadyState
            End If

            'Restoring user parameter back
            My.Component.TestComplete.RestoreParamDocument(pioUserParameters)

            'Close the working file in the filename specified
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            'Close other files
            ReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ReadyState
            End If
            'Restoring user parameter back
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            ' A last pass closes whatever is still open from the working and template folders
            ' before the base result is returned.
            ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
            If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ReadyState
            End If

        Catch exp As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As System.Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU3x4903_TestComplete_Error
            Trace.TraceError("Error : " & oEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw oEx
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete

    End Function

#End Region

#End Region

#Region " Class custom exception enumeration "

    ''' <summary>
    ''' Each lifecycle method sets one of these values as ErrorNumber on the exception it wraps, so
    ''' the number shows which phase failed.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer

        AU3x4903_PreInit_Error = 2021832
        AU3x4903_Init_Error = 2021833
        AU3x4903_InitComplete_Error = 2021834
        AU3x4903_PreTest_Error = 2021835
        AU3x4903_Test_Error = 2021836
        AU3x4903_TestComplete_Error = 2021837
    End Enum

#End Region

End Class
