' Drives one assessed Word exercise through the plugin lifecycle: PreInit checks that the
' application is installed, empties the template folder and captures user parameters, and Init
' copies the source files, opens a new maximized document and saves document parameters.
' InitComplete hides the rulers in every open document, and Test then scores 100 if any document
' shows its rulers again and 0 otherwise. TestComplete restores the saved parameters, closes the
' document without saving and closes the remaining files. The oDocument and pioUserParameters
' fields carry state between phases, so PreInit must run before Init and TestComplete. Every phase
' rethrows WindowsApplicationException unchanged and wraps any other exception with an error
' number for that phase.
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports System.Runtime.InteropServices
Imports MsWord = Microsoft.Office.Interop.Word

Friend Class AU3x4102
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

#Region " Class properties "
    ''' <summary>
    ''' Word document created in Init and closed without saving in TestComplete; it stays Nothing
    ''' until Init has run.
    ''' </summary>
    Private oDocument As MsWord.Document = Nothing
    ''' <summary>
    ''' User parameters captured in PreInit and passed on by Init and TestComplete to save and
    ''' restore document and application settings; they stay Nothing if PreInit returned early.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
#End Region

#Region " Class methods "

#Region " Enumerations "
    ''' <summary>
    ''' Error numbers attached to wrapped exceptions, one per phase; only the first is explicit and
    ''' the rest count up from it, so Init_Error is 2021140 and TestComplete_Error is 2021144.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU3x4102_PreInit_Error = 2021139
        AU3x4102_Init_Error
        AU3x4102_InitComplete_Error
        AU3x4102_PreTest_Error
        AU3x4102_Test_Error
        AU3x4102_TestComplete_Error
    End Enum
#End Region

#Region " Accessors "

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Exposes the inherited pioPaths field under this class's own Paths name; the phases use it
    ''' directly for SourceFilePath and FullTemplatePath, and call it with Resources to get the
    ''' destination folder.
    ''' </summary>
    Protected Overloads Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region " Public methods "
    Public Overrides Function PreInit() As ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            ' If the installation check reports anything other than Ok, that state is returned at
            ' once, and the template folder, common tasks and user parameters are all skipped.
            Dim oResult As ReadyState = My.Component.PreInit.isApplicationInstalled(Resources)

            If oResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oResult
            End If

            'Vide le templatepath
            FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))

            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            'Récupération des Paramètres utilisateur
            Me.pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch oWAException As WindowsApplicationException
            ' Exceptions already of the plugin's own type are rethrown as they are so that their
            ' error number survives; the trace is closed first on every exit path.
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch exception As Exception
            ' Any other failure is wrapped with the PreInit error number and logged before it is
            ' thrown.
            Dim oWAException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, exception)
            oWAException.ErrorNumber = enuExceptionNumber.AU3x4102_PreInit_Error
            Trace.TraceError("Error : " & oWAException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw oWAException
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base PreInit supplies the final ready state, and it is reached only after every
        ' local step has succeeded.
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim oFolderInfos As FolderInfos
        Dim oFileInfo As FileInfos
        Dim oFileInfosX As FolderInfos
        Try
            oFolderInfos = New FolderInfos
            oFolderInfos.SourceFolder = Paths.SourceFilePath
            ' Copies the exercise's source files into the destination folder resolved from
            ' Resources before Word opens anything.
            oFolderInfos.DestinationFolder = Paths(Resources)
            FileSystem.FileCopy(oFolderInfos)

            ' A new blank document is added and kept in the field so that TestComplete can close
            ' it later.
            oDocument = My.Component.ApplicationManager.Application.Documents.Add

            oDocument.Activate()

            If Not oDocument Is Nothing Then
                ' Maximizes Word's active window, which after Activate is the new document.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = MsWord.WdWindowState.wdWindowStateMaximize
            End If

            'Sauvegarde des paramètres du document
            My.Component.Init.SaveParamDocument(Me.pioUserParameters)
            ' Shared final Init steps, which run after the document exists and its parameters have
            ' been saved with the user parameters captured in PreInit.
            My.Component.Init.FinalTasks(Resources, Paths)

        Catch oWAException As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch exception As Exception
            Dim oWAException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, exception)
            oWAException.ErrorNumber = enuExceptionNumber.AU3x4102_Init_Error
            Trace.TraceError("Error : " & oWAException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw oWAException
        Finally
            oFolderInfos = Nothing
            oFileInfo = Nothing
            oFileInfosX = Nothing
        End Try


        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Dim oDoc As MsWord.Document = Nothing
        Try
            ' Turns rulers off in the active pane of every open document, which gives Test a known
            ' starting state; with no documents open, nothing changes.
            If My.Component.ApplicationManager.Application.Documents.Count > 0 Then
                For Each oDoc In My.Component.ApplicationManager.Application.Documents
                    oDoc.ActiveWindow.ActivePane.DisplayRulers = False
                Next
            End If
        Catch oWAException As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch exception As Exception
            Dim oWAException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, exception)
            oWAException.ErrorNumber = enuExceptionNumber.AU3x4102_InitComplete_Error
            Trace.TraceError("Error : " & oWAException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw oWAException
        Finally
            oDoc = Nothing
        End Try


        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function
#End Region

#Region " Interface "
    Public Overrides Function PreTest() As ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Dim oDocument As MsWord.Document = Nothing

        Dim oResult As ReadyState = Nothing
        Try
            'Tests préliminaires
            oResult = My.Component.PreTest.CommonTasks(Resources)
            ' A non-Ok result from the common pre-test checks is returned without bringing the
            ' application forward or calling the base PreTest.
            If oResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oResult
            End If

            'Fenêtre du document chargé en premier plan
            My.Component.ApplicationManager.Activate()

        Catch oWAException As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch exception As Exception
            Dim oWAException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, exception)
            oWAException.ErrorNumber = enuExceptionNumber.AU3x4102_PreTest_Error
            Trace.TraceError("Error : " & oWAException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw oWAException
        Finally
            oDocument = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function
#End Region

#Region " Test "
    Public Overrides Function Test(ByRef result As Result) As ReadyState
        Dim bFound As Boolean = False
        Dim oDocument As MsWord.Document = Nothing

        ' result is replaced with a fresh Result before anything else, so the caller gets a new
        ' object even if an exception follows.
        result = New Result()
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            'Parcours la collection pour chercher le document de la réalisation.
            For Each oDocument In My.Component.ApplicationManager.Application.Documents
                ' Stops at the first document whose active pane shows rulers; since InitComplete
                ' hid them all, a match means rulers were turned back on. For example, three
                ' documents with rulers off, off and on set bFound to True on the third.
                If oDocument.ActiveWindow.ActivePane.DisplayRulers Then
                    bFound = True
                    Exit For
                End If
            Next

            ' No document with rulers, including an empty Documents collection, scores 0 with the
            ' Html_Response_A message; both outcomes return Ok, and the base Test is never called.
            If Not bFound Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            Else
                result.Score = 100
                result.Message = Resources.HtmlWellDone
            End If

        Catch oWAException As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch exception As Exception
            Dim oWAException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, exception)
            oWAException.ErrorNumber = enuExceptionNumber.AU3x4102_Test_Error
            Trace.TraceError("Error : " & oWAException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw oWAException
        Finally
            oDocument = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)

    End Function
#End Region

#Region " Test complete "

    Public Overrides Function TestComplete() As ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Dim oResult As ReadyState
        Dim oCloseResult As ReadyState
        Try
            ' A None state from the common tasks still triggers the folder clean-up, and a failure
            ' there takes precedence; any other non-Ok state is returned at once with no clean-up.
            ' For example, None followed by a successful clean-up returns the original None.
            oResult = My.Component.TestComplete.CommonTasks(Resources)
            If oResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                If oResult.ReadyState = ReadyState.EnuReadyState.None Then
                    oCloseResult = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If oCloseResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oCloseResult
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oResult
            End If

            'Restauration des paramètres du document
            My.Component.TestComplete.RestoreParamDocument(Me.pioUserParameters)

            'Fermeture du document word
            Try
                ' Closes the document created in Init and discards its changes; a COMException
                ' here is ignored so that the rest of the clean-up still runs.
                Me.oDocument.Close(False)
            Catch exception As COMException

            End Try

            ' Each remaining clean-up step ends the phase on a non-Ok result and skips the steps
            ' after it, so a CloseOtherFiles failure also skips restoring the application
            ' parameters.
            oResult = My.Component.TestComplete.CloseOtherFiles(Resources)
            If oResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oResult
            End If

            'Restauration des paramètres de l'application
            My.Component.TestComplete.RestoreParamApplication(Me.pioUserParameters)

            ' Final close pass over the destination and template folders, run after the
            ' application parameters have been restored.
            oResult = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            If oResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oResult
            End If

        Catch oWAException As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch exception As Exception
            Dim oWAException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, exception)
            oWAException.ErrorNumber = enuExceptionNumber.AU3x4102_TestComplete_Error
            Trace.TraceError("Error : " & oWAException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw oWAException
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Reached only when every clean-up step has returned Ok.
        Return MyBase.TestComplete()

    End Function
#End Region

#End Region

End Class
