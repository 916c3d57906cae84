' Sets up, grades and tears down one Word exercise by overriding the phase functions of the
' assigned-unit manager base class. PreInit checks that the application is installed, empties the
' template folder and captures user settings into pioUserParameters. Init copies the exercise
' files and the template, opens the first destination file maximized and passes those settings on,
' and InitComplete saves that document. PreTest checks common conditions and that the template is
' present, Test scores the open documents, and TestComplete restores the settings and closes
' files. The phases depend on the folders, open documents and saved parameters left by earlier
' ones, so they must run in that order.
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.CertificateGenerator
Imports System.Runtime.InteropServices.Marshal

''' <summary>
''' On success, every overridden phase except Test ends by returning the base class's result for
''' that phase; Test builds its own ReadyState instead.
''' </summary>
Friend Class AU3x4702
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

#Region "Enumération"

    ''' <summary>
    ''' Enumération des erreurs spécifiques à la classe
    ''' </summary>
    ''' <remarks></remarks>
    Friend Enum enuExceptionNumber
        ''' <summary>
        ''' The error numbers are consecutive from this seed: Init_Error is 2021773,
        ''' InitComplete_Error is 2021774, and so on up to TestComplete_Error at 2021777, so a
        ''' wrapped exception's number alone shows which phase failed.
        ''' </summary>
        AU3x4702_PreInit_Error = 2021772
        AU3x4702_Init_Error
        AU3x4702_InitComplete_Error
        AU3x4702_PreTest_Error
        AU3x4702_Test_Error
        AU3x4702_TestComplete_Error
    End Enum

#End Region

#Region "Propriétés publiques"

    ''' <summary>
    ''' Identifiant unique de l'unité assignée - Déclaration de la propriété (vide de sens)
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get

    End Property

#End Region

#Region "Variables privées"

    ''' <summary>
    ''' Holds the settings captured by PreInit, which Init and TestComplete read later. It stays
    ''' Nothing if PreInit returns early or throws before SaveParamApplication runs.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

#End Region

#Region "Propriétés et fonctions protégées"

    ''' <summary>
    ''' Gestion des chemins
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Protected Property Paths() As Component.Paths
        Get
            ' DirectCast narrows the inherited pioPaths field to Component.Paths without
            ' converting it, so it throws InvalidCastException if that field holds an unrelated
            ' type.
            Return DirectCast(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            ' Writes through to the same inherited field, so the base class sees the new value
            ' too.
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Subs d'interface"

    ''' <summary>
    ''' Tache de pré-initialisation
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        ' Every exit from this function, whether an early return, a rethrow or the normal end,
        ' calls FinTrace so that each DebutTrace is paired with it.
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim objReturn As ReadyState
            objReturn = My.Component.PreInit.isApplicationInstalled(Resources)
            ' A non-Ok state, for instance when the application is missing, is passed straight
            ' back, and none of the folder or settings work below happens.
            If objReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return objReturn
            End If

            ' Vide le dossier des templates
            Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))

            ' Execution des imports et copy des fichiers
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            ' Sauvegarde les paramétres utilisateur.
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)
        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            ' Exceptions already of the project's own type pass through unchanged, so their
            ' original error number survives; only the trace is closed.
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with this class name and the PreInit error number,
            ' logged through Trace.TraceError and thrown, with the original kept as the inner
            ' exception.
            Dim apeException As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            apeException.ErrorNumber = enuExceptionNumber.AU3x4702_PreInit_Error
            Trace.TraceError("Error : " & apeException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw apeException
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        'Nous n'avons pas besoin d'assistant pour cette UA
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Copies the exercise files into the working folder and fills the template folder that PreInit
    ''' emptied. It then opens the first destination file in Word as the active, maximized document.
    ''' </summary>
    Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            Dim oFiles As New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            oFiles.SourceFolder = Paths.SourceFilePath
            ' Paths(Resources) is the working folder that TestComplete later passes to its closing
            ' call, so files copied here are among those it closes.
            oFiles.DestinationFolder = Paths(Resources)
            ' Source and destination names come in numbered pairs from Resources. Only pairs 1 and
            ' 3 are copied here; name 2 is the template that PreTest looks for.
            oFiles.FileInfosList.Add(New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1")))
            oFiles.FileInfosList.Add(New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_3"), Resources.GetStringValue("File_DestinationName_3")))
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(oFiles)

            ' The template folder PreInit emptied receives the exercise's template.
            Dim oTemplates As New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            oTemplates.SourceFolder = Paths.SourceFilePath
            oTemplates.DestinationFolder = Paths.FullTemplatePath(Resources)
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(oTemplates)

            ' GetFullPath normalises the combined path before Word opens it. Activate makes this
            ' file the active document, which Test later requires to end with destination name 1.
            My.Component.ApplicationManager.Application.Documents.Open(IO.Path.GetFullPath(IO.Path.Combine(oFiles.DestinationFolder, Resources.GetStringValue("File_DestinationName_1")))).Activate()
            ' This applies to whichever window is active, which is the one for the document
            ' activated just above.
            My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMaximize

            ' Uses the settings captured in PreInit, so PreInit must have completed first.
            My.Component.Init.SaveParamDocument(pioUserParameters)
            My.Component.Init.FinalTasks(Resources, Paths)

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim oEx As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU3x4702_Init_Error
            Trace.TraceError("Error : " & oEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw oEx
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        ' The base Init result is returned only after every step above has succeeded.
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Tache de complétion d'initialisation
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try

            ' This guard is needed because Word's ActiveDocument is unavailable when no document
            ' is open. With zero documents nothing is saved and the phase still succeeds.
            If My.Component.ApplicationManager.Application.Documents.Count > 0 Then
                My.Component.ApplicationManager.Application.ActiveDocument.Save()
            End If
        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim apeException As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            ' InitComplete reuses the initialisation message but carries its own error number,
            ' 2021774, which is what tells it apart from an Init failure.
            apeException.ErrorNumber = enuExceptionNumber.AU3x4702_InitComplete_Error
            Trace.TraceError("Error : " & apeException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw apeException
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        'Nous n'avons pas besoin d'assistant pour cette UA
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Fonction de pré - test
    ''' </summary>
    ''' <returns>True si le module peut être testé, sinon false</returns>
    ''' <remarks></remarks>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim dclDocument As Microsoft.Office.Interop.Word.Document = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            ' Execution tâches communes
            Dim objReturn As ReadyState
            ' The common checks come first. A non-Ok state returns without activating the
            ' application or looking for the template.
            objReturn = My.Component.PreTest.CommonTasks(Resources)
            If objReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReturn
            End If

            My.Component.ApplicationManager.Activate()

            ' Looks in the template folder filled by Init for the file named by
            ' File_DestinationName_2. A missing template comes back as a non-Ok state for the
            ' caller rather than as an exception.
            objReturn = My.Component.PreTest.hasTemplate(Paths.FullTemplatePath(Resources), Resources.GetStringValue("File_DestinationName_2"), Resources)
            If objReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReturn
            End If
        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim apeException As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            apeException.ErrorNumber = enuExceptionNumber.AU3x4702_PreTest_Error
            Trace.TraceError("Error : " & apeException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw apeException
        Finally
            dclDocument = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Teste l'unité
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim dclDocument As Microsoft.Office.Interop.Word.Document = Nothing
        ' Counts the open documents whose names match either of the two exercise files.
        Dim intI As Integer = 0
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        'on envoie un objet de type result qui sera complété par les réponses du test (ne pas oublier de l'ajouter sur chaque return)
        result = New Result
        ' result is replaced before the Try, so the caller's reference holds a fresh Result on
        ' every path, including when an exception is thrown.
        Try
            ' With no documents open, the answer scores 0 with response A. The returned state is
            ' still Ok, because the ReadyState reports that the test ran and the score carries the
            ' verdict.
            If My.Component.ApplicationManager.Application.Documents.Count = 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Matching is case-insensitive and compares only the end of the full path, so a
            ' document with the same file name in another folder also counts.
            For Each dclDocument In My.Component.ApplicationManager.Application.Documents
                If dclDocument.FullName.ToLower.EndsWith(Resources.GetStringValue("File_DestinationName_1").ToLower) Or dclDocument.FullName.ToLower.EndsWith(Resources.GetStringValue("File_DestinationName_3").ToLower) Then
                    intI += 1
                End If
            Next

            ' Exactly two matches are needed. With both exercise files open, intI is 2 and
            ' checking goes on. With only the first open it is 1, and with a third matching
            ' document it is 3; either case gives score 0 and response A.
            If intI <> 2 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Having both files open is not enough: the active one must be destination file 1,
            ' otherwise the score is 0 with response B. For example, both files open with file 3
            ' in front fails here.
            If Not My.Component.ApplicationManager.Application.ActiveDocument.FullName.ToLower.EndsWith(Resources.GetStringValue("File_DestinationName_1").ToLower) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when all three checks pass. Unlike the other phases, success returns a
            ' fresh Ok state rather than the base class's Test result.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim apeException As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            apeException.ErrorNumber = enuExceptionNumber.AU3x4702_Test_Error
            Trace.TraceError("Error : " & apeException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw apeException
        Finally
            ' Clears the loop variable whether the test returned or threw.
            dclDocument = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Tache de complétion des tests
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim objReturn As ReadyState
            ' The common closing tasks decide whether cleanup goes ahead. Any non-Ok state ends
            ' the phase in this block, and the None state gets the extra handling below.
            objReturn = My.Component.TestComplete.CommonTasks(Resources)
            If objReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' In the Supprimer state, files in the Jalralor folders are also closed. A
                ' failed close is returned in place of objReturn.
                If objReturn.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim objReturnClose As ReadyState
                    objReturnClose = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If objReturnClose.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return objReturnClose
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                ' For non-Ok states other than None, no settings are restored and no files are
                ' closed.
                Return objReturn
            End If

            ' On restaure les paramétres utilisateur.
            My.Component.TestComplete.RestoreParamDocument(pioUserParameters)

            ' Fermeture des documents uniquement s'ils ont été enregistré ou si l'utilisateur a confirmé la non sauvegarde.
            My.Component.TestComplete.CloseWorkingFile(Resources, 3)

            ' Fermeture de tous les documents ouverts en dehors du dossier Jalralor
            objReturn = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' If other files cannot be closed, the application parameters are not restored and
            ' files in the Jalralor folders stay open.
            If objReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return objReturn
            End If

            'on restaure les paramétres application. 
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            ' Fermeture de tous les documents ouverts dans le dossier jalralor
            objReturn = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            ' This is the last step, so a failed close here is returned after both the document
            ' and the application parameters have already been restored.
            If objReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return objReturn
            End If

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim apeException As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            apeException.ErrorNumber = enuExceptionNumber.AU3x4702_TestComplete_Error
            Trace.TraceError("Error : " & apeException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw apeException
        End Try
        ' Reached only when the common tasks, both restores and both checked closing calls have
        ' succeeded.
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        'Nous n'avons pas besoin d'assistant pour cette UA
        Return MyBase.TestComplete()
    End Function

#End Region

End Class
