' Runs one Excel exercise through the plugin's phase methods. PreInit checks the environment and
' saves the user's parameters. Init copies the source workbook into the working folder and opens
' it in Excel. InitComplete saves it, and PreTest runs a chain of checks that stops at the first
' non-Ok state. Test grades the alignment of row 4 on the first sheet, and TestComplete closes
' files and restores the saved parameters. Every phase traces its start and end, passes
' WindowsApplicationException through unchanged, and wraps any other exception with the phase's
' number from enuExceptionNumber.
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools

''' <summary>Class of the assigned unit (AU4x4118).</summary>
'''<para>Name: Activer la mise en forme</para>
'''<para>Name: Visualiser la mise en forme conditionnelle</para>
''' <remarks>Object - AP40-41800-001</remarks>
''' <remarks>File name - AU4x4118.vb </remarks>
Friend Class AU4x4118
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

    Private pioUserParameters As Tools.UserParameters

    ''' <summary>
    ''' Shadows the base Paths so callers get the base field pioPaths typed as Component.Paths,
    ''' which exposes SourceFilePath, PersonalFolder, TemplateFolder and the Resources indexer. The
    ''' getter and setter share that one field, so the base class and this class always see the same
    ''' object.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal Value As Component.Paths)
            pioPaths = Value
        End Set
    End Property

#Region "Overrides Method And Property"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    'COMPONENT.V1.PREINIT.STANDARD
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        ' Each exit path below, whether a return or a throw, calls FinTrace with the same method
        ' name, so start and end traces stay paired.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            ' Any state other than Ok is returned as is. In that case CommonTasks, SaveParamUser
            ' and the base PreInit are all skipped.
            Dim loReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            If loReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return loReadyState
            End If

            Call My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)
            ' Keeps the saved user parameters in the field so TestComplete can pass the same
            ' object back to RestoreParamUser.
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)
        Catch loJalralorEx As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim loJalralorEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            loJalralorEx.ErrorNumber = enuExceptionNumber.AU4x4118_PreInit_Error
            Trace.TraceError("Error : " & loJalralorEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw loJalralorEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only after every step above succeeded. The base PreInit result is what the
        ' caller gets, so the base class can still report a non-Ok state.
        Return MyBase.PreInit()
    End Function

    'COMPONENT.V1.Init.Standard
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim lofoFolderInfos As Client.Plugin.Base.Component.FolderInfos
        Dim lofiFileInfos As Client.Plugin.Base.Component.FileInfos
        Dim lowkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")
        Try
            '---1. Copier les fichiers sources dans le dossier de travail.
            lofoFolderInfos = New Client.Plugin.Base.Component.FolderInfos
            ' One copy job: a single source/destination pair, both names read from resources,
            ' copied from SourceFilePath into the working folder given by Paths.Item(Resources).
            lofoFolderInfos.SourceFolder = Paths.SourceFilePath
            lofoFolderInfos.DestinationFolder = Paths.Item(Resources)
            lofiFileInfos = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            lofoFolderInfos.FileInfosList.Add(lofiFileInfos)
            Client.Plugin.Base.Component.FileSystem.FileCopy(lofoFolderInfos)

            '---2. Ouvrir le fichier facture.xsl dans Excel.
            lowkBook = My.Component.ApplicationManager.Application.Workbooks.Open(System.IO.Path.GetFullPath((System.IO.Path.Combine(lofoFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1")))))

            'Rendre actif le classeur facture.xsl
            lowkBook.Activate()
            'Masquer les indicateurs de commentaires
            My.Component.ApplicationManager.Application.DisplayCommentIndicator = Microsoft.Office.Interop.Excel.XlCommentDisplayMode.xlNoIndicator

            'Rendre la fenêtre Excel active au premier plan ;-)
            If lowkBook IsNot Nothing Then
                ' Maximizes Excel's active window, which belongs to the workbook activated just
                ' above.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            'TACHES FINALES
            Call My.Component.Init.FinalTasks(Resources, Paths.SourceFilePath, IO.Path.GetFullPath(IO.Path.Combine(Paths.PersonalFolder, Resources.JalralorExerciseFolder)))

        Catch loJalralorEx As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim loJalralorEx As New Common.Exceptions.WindowsApplicationException(("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString), ex)
            loJalralorEx.ErrorNumber = enuExceptionNumber.AU4x4118_Init_Error
            Trace.TraceError("Error : " & loJalralorEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw loJalralorEx
        Finally
            ' Runs on success and on every throw. It only drops the local references to the COM
            ' workbook and the copy descriptors; the workbook stays open in Excel for the later
            ' phases.
            lowkBook = Nothing
            lofiFileInfos = Nothing
            lofoFolderInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")
        Try
            '---3. Enregistrer le fichier dans le dossier de travail.
            If My.Component.ApplicationManager.Application.Workbooks.Count >= 1 Then
                ' Saves whichever workbook is active, normally the one Init activated. The Count
                ' check keeps Save from being called when Excel has no workbook open.
                My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
            End If

        Catch loJalralorEx As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim loJalralorEx As New Common.Exceptions.WindowsApplicationException(("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString), ex)
            loJalralorEx.ErrorNumber = enuExceptionNumber.AU4x4118_InitComplete_Error
            Trace.TraceError("Error : " & loJalralorEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw loJalralorEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim loReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim lowkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")
        Try
            ' Each check in this chain returns a ReadyState, and the first non-Ok one is returned
            ' to the caller without running the rest. Later checks need the workbook obtained in
            ' step 4, so the order matters.
            loReadyState = My.Component.PreTest.CommonTasks(Resources)
            If loReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return loReadyState
            End If
            '---2.
            My.Component.ApplicationManager.Activate()
            '---3.
            loReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If loReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return loReadyState
            End If
            '---4.
            loReadyState = My.Component.PreTest.GetWorkBook(Resources, lowkBook, System.IO.Path.GetFullPath((System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1")))))
            If loReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return loReadyState
            End If
            '---5.
            loReadyState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If loReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return loReadyState
            End If
            '---6.
            loReadyState = My.Component.PreTest.IsWorkBookActive(Resources, lowkBook)
            If loReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return loReadyState
            End If
            '---7.
            loReadyState = My.Component.PreTest.IsSheetNumberOK(Resources, lowkBook)
            If loReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return loReadyState
            End If
            '---8.
            loReadyState = My.Component.PreTest.IsSheetsNameOK(Resources, lowkBook, 0)
            If loReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return loReadyState
            End If
            '---10.
            loReadyState = My.Component.PreTest.IsCommentOK(Resources, lowkBook, 1, "D11")
            If loReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return loReadyState
            End If
            '---11.
            loReadyState = My.Component.PreTest.IsCommentOK(Resources, lowkBook, 2, "D11")
            If loReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return loReadyState
            End If
            '---16.
            loReadyState = My.Component.PreTest.isMedianTheme(Resources, lowkBook.Theme)
            If loReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return loReadyState
            End If

        Catch loJalralorEx As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim loJalralorEx As New Common.Exceptions.WindowsApplicationException(("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString), ex)
            loJalralorEx.ErrorNumber = enuExceptionNumber.AU4x4118_PreTest_Error
            Trace.TraceError("Error : " & loJalralorEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw loJalralorEx
        Finally
            ' Only clears the local reference; the workbook itself is left open.
            lowkBook = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function

    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim lort As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim lowksht As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim lowkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        ' The ByRef result is replaced with a new object first, so the caller never sees a Result
        ' left over from an earlier call.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result()

        ' Grades whichever workbook is active rather than looking it up by path; PreTest's
        ' IsWorkBookActive step checks that this is the working file.
        lowkBook = My.Component.ApplicationManager.Application.ActiveWorkbook
        TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")
        Try
            '----1.On passe sur la feuille
            lowksht = lowkBook.Worksheets(1)
            '----2.On vérifie si la plage est sélectionnée
            If lowksht.Range("B4").Text.ToString = "" Or lowksht.Range("C4").Text.ToString = "" Or lowksht.Range("D4").Text.ToString = "" Or lowksht.Range("E4").Text.ToString = "" Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' From here on, all four cells are known to show text.
            lort = lowksht.Range("B4:E4")
            '----3.On vérifie si l'alignement centré est toujours présent
            If IsDBNull(lort.HorizontalAlignment) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                ' CInt is only reached once the DBNull case has been handled above, and any other
                ' uniform alignment, left or right included, scores 0.
                If CInt(lort.HorizontalAlignment) <> Microsoft.Office.Interop.Excel.XlHAlign.xlHAlignCenter Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_A")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            End If
            '----4.On vérifie si l'alignement par défaut est toujours en place
            If CInt(lowksht.Range("A4").HorizontalAlignment) <> 1 Or _
                CInt(lowksht.Range("F4").HorizontalAlignment) <> 1 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            '----5.
            result.Score = 100
            result.Message = Resources.HtmlWellDone
        Catch loJalralorEx As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim loJalralorEx As New Common.Exceptions.WindowsApplicationException(("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString), ex)
            loJalralorEx.ErrorNumber = enuExceptionNumber.AU4x4118_Test_Error
            Trace.TraceError("Error : " & loJalralorEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw loJalralorEx
        Finally
            ' Drops the local COM references on every exit path; nothing is closed or saved here.
            lowkBook = Nothing
            lowksht = Nothing
            lort = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' A full-score answer returns the same Ok state as the failed answers above; the grade
        ' lives only in result.
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            '---1.
            Dim loReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If loReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If loReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' --- Fermeture de tout les fichiers JALRALOR
                    Dim loReadyStateC As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.Item(Resources), Paths.TemplateFolder(Resources), Resources)
                    If loReadyStateC.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return loReadyStateC
                    End If
                End If

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return loReadyState
            End If

            '---2.
            loReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If loReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return loReadyState
            End If

            '---3.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            '---4.
            loReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If loReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return loReadyState
            End If

            '---5.
            My.Component.TestComplete.RestoreParamUser(Resources, Paths.SourceFilePath, pioUserParameters)

            '---6.
            ' --- Fermeture de tout les fichiers JALRALOR  
            loReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.Item(Resources), Paths.TemplateFolder(Resources), Resources)

            If loReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return loReadyState
            End If
        Catch loJalralorEx As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim loJalralorEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            loJalralorEx.ErrorNumber = enuExceptionNumber.AU4x4118_TestComplete_Error
            Trace.TraceError("Error : " & loJalralorEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw loJalralorEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete
    End Function

#End Region

#Region "enumerations"
    ''' <summary>
    ''' One error number per phase, assigned to the ErrorNumber of the exception wrapped in that
    ''' phase's Catch. The six values are consecutive and distinct, so a logged number identifies
    ''' both the class and the phase.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU4x4118_PreInit_Error = 2004926
        AU4x4118_Init_Error = 2004927
        AU4x4118_InitComplete_Error = 2004928
        AU4x4118_PreTest_Error = 2004929
        AU4x4118_Test_Error = 2004930
        AU4x4118_TestComplete_Error = 2004931
    End Enum
#End Region

End Class
