' Shared helpers that put the shared Excel application back in order: they restore user settings
' through a macro workbook and the registry, close working, unsaved or named workbooks, and empty
' the working and template folders. Every method opens with a start trace and writes a matching
' end trace on each exit path. An exception that is already a WindowsApplicationException is
' rethrown unchanged, and any other is wrapped in one carrying that method's number from
' enuExceptionNumber and logged. The functions that decide whether work may go on return a
' ReadyState: Ok, Bypassed, or ShowDialogAndWaitForManualAction with a warning message box built
' from resource strings.
Imports Jalralor.Editions.Mediaplus
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools

Namespace My.Component
    ''' <summary>
    ''' Has only a private constructor and no members, so it cannot be created from outside and
    ''' carries no behavior.
    ''' </summary>
    Friend NotInheritable Class Test
        Private Sub New()
        End Sub
    End Class
    ''' <summary>
    ''' A holder for Shared members only; its private constructor keeps it from being created.
    ''' </summary>
    Friend NotInheritable Class [TestComplete]

#Region " Declarations "

#Region " Enumérations "
        ''' <summary>
        ''' Each method that wraps a foreign exception sets ErrorNumber to its own value here, so a
        ''' logged error can be traced back to the method that raised it.
        ''' </summary>
        Friend Enum enuExceptionNumber
            TestComplete_RestoreParamUser_Error = 2005810
            TestComplete_CloseWorkingFile_Error = 2005811
            TestComplete_CloseNewFiles_Error = 2005812
            TestComplete_CloseOtherFiles_Error = 2005813
            TestComplete_CloseFileName_Error = 2005815
            TestComplete_CommonTasks_Error = 2005839
            Test_complete_CloseAllFilesInJalralorFolders_Error = 2005840
        End Enum
#End Region

#End Region

        ''' <summary>
        ''' Blocks creation, because every member is Shared.
        ''' </summary>
        Private Sub New()
        End Sub

#Region " AuTestComplete "
        ''' <summary>
        ''' Does nothing when userParameters is Nothing. Otherwise it opens the macro workbook found
        ''' under sPathFileMacro, runs its ChangeRep macro with the saved OldFilePath, and closes
        ''' the workbook again. It then writes the saved tooltip scheme to the current user's
        ''' registry and sets Excel's comment indicator back to the saved value.
        ''' </summary>
        Friend Shared Sub RestoreParamUser(ByVal resources As Client.Plugin.Base.V1.ResourceManager, ByVal sPathFileMacro As String, ByVal userParameters As UserParameters)
            Dim wrkBook As Microsoft.Office.Interop.Excel.Workbook
            Dim regkeyToolBars As Microsoft.Win32.RegistryKey = Nothing

            Call TraceHelp.DebutTrace("TestComplete", "RestoreParamUser")

            Try
                If Not userParameters Is Nothing Then
                    '---------------------------------------------------
                    ' Ouvre le fichier de Macro pour restaure restaurer
                    ' les paramètres utilisateurs
                    '---------------------------------------------------
                    wrkBook = ApplicationManager.Application.Workbooks.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(sPathFileMacro, resources.GetStringValue("File_Macro"))))
                    ' Application.Run needs the qualified form "workbook!module.macro", so the
                    ' name comes from the File_Macro and ModuleName_Macro resources. The workbook
                    ' must already be open, which is why the Open call comes first.
                    ApplicationManager.Application.Run(resources.GetStringValue("File_Macro") & "!" & resources.GetStringValue("ModuleName_Macro") & ".ChangeRep", userParameters.OldFilePath)
                    ' Closed only after the macro has run, because closing it earlier would make
                    ' the macro name unresolvable.
                    wrkBook.Close()
                    If Not userParameters.ShowToolTips Is Nothing Then
                        ' Opened writable (second argument True). If the key does not exist,
                        ' OpenSubKey returns Nothing and the tooltip step is skipped.
                        regkeyToolBars = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\12.0\Common\Toolbars", True)
                        If Not regkeyToolBars Is Nothing Then
                            ' The value is overwritten only when it already exists, so the code
                            ' never creates ScreenTipScheme on a machine that lacks it.
                            If Not regkeyToolBars.GetValue("ScreenTipScheme") Is Nothing Then
                                ' The saved setting is written as a DWORD, the kind this value is
                                ' stored as.
                                regkeyToolBars.SetValue("ScreenTipScheme", userParameters.ShowToolTips, Microsoft.Win32.RegistryValueKind.DWord)
                            End If
                            ' Closing the key releases the registry handle before the comment
                            ' indicator is set.
                            regkeyToolBars.Close()
                        End If
                    End If
                    ApplicationManager.Application.DisplayCommentIndicator = userParameters.CommentStatus
                End If
            Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
                Call TraceHelp.FinTrace("TestComplete", "RestoreParamUser")
                Throw
            Catch ex As Exception
                ' Any other error is wrapped, numbered, logged and rethrown. The end trace is
                ' written before the throw, because the end trace after End Try is never reached
                ' on this path.
                Dim windowsApplicationException As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode de vérification sur l'existence d'une imprimante", ex)
                windowsApplicationException.ErrorNumber = enuExceptionNumber.TestComplete_RestoreParamUser_Error
                Trace.TraceError("Error : " & windowsApplicationException.ToString)
                Call TraceHelp.FinTrace("TestComplete", "RestoreParamUser")
                Throw windowsApplicationException
            End Try
            Call TraceHelp.FinTrace("TestComplete", "RestoreParamUser")
        End Sub

        ''' <summary>
        ''' Closes, without saving, every open workbook whose name matches a resource
        ''' File_DestinationName_1 through File_DestinationName_iNbFile. With iNbFile = 2 it looks
        ''' up File_DestinationName_1 and File_DestinationName_2. With 0 or a negative count the
        ''' outer loop does not run and nothing is closed.
        ''' </summary>
        Friend Shared Sub CloseWorkingFile(ByVal resources As Client.Plugin.Base.V1.ResourceManager, ByVal iNbFile As Integer)
            Dim wrkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
            Dim i As Integer
            Call TraceHelp.DebutTrace("TestComplete", "CloseWorkingFile")
            Try
                Try
                    For i = 1 To iNbFile
                        For Each wrkBook In ApplicationManager.Application.Workbooks
                            ' The comparison ignores case, so "Result.xlsx" open in Excel matches
                            ' a resource value of "RESULT.XLSX". The resource is looked up again
                            ' for every open workbook.
                            If wrkBook.Name.ToLower = resources.GetStringValue(Convert.ToString("File_DestinationName_" & i)).ToLower Then
                                ' Passing False closes the workbook and drops its unsaved changes,
                                ' so no save prompt can stop the run.
                                wrkBook.Close(False)
                            End If
                        Next
                    Next
                Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
                    Call TraceHelp.FinTrace("TestComplete", "CloseWorkingFile")
                    Throw
                Catch ex As Exception
                    Dim windowsApplicationException As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la fermeture des fichiers de travail", ex)
                    windowsApplicationException.ErrorNumber = enuExceptionNumber.TestComplete_CloseWorkingFile_Error
                    Trace.TraceError("Error : " & windowsApplicationException.ToString)
                    Call TraceHelp.FinTrace("TestComplete", "CloseWorkingFile")
                    Throw windowsApplicationException
                End Try
            Finally
                ' Clears the local workbook reference on every exit, including after a rethrow.
                wrkBook = Nothing
            End Try
            Call TraceHelp.FinTrace("TestComplete", "CloseWorkingFile")
        End Sub

        ''' <summary>
        ''' Closes without saving every workbook that has never been saved to disk, which is a
        ''' workbook whose Path is empty.
        ''' </summary>
        Friend Shared Sub CloseNewFiles()
            Dim wrkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
            Dim i As Integer
            Call TraceHelp.DebutTrace("TestComplete", "CloseNewFiles")
            Try
                Try
                    ' The loop walks from the highest index down to 1. Closing a workbook
                    ' renumbers the ones after it, and counting down means those have already been
                    ' visited. With three workbooks where number 2 is unsaved, closing 2 moves 3
                    ' into slot 2, but slot 3 was checked first.
                    For i = ApplicationManager.Application.Workbooks.Count To 1 Step -1
                        wrkBook = ApplicationManager.Application.Workbooks.Item(i)
                        If wrkBook.Path = "" Then
                            wrkBook.Close(False)
                        End If
                    Next
                Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
                    Call TraceHelp.FinTrace("TestComplete", "CloseNewFiles")
                    Throw
                Catch ex As Exception
                    Dim windowsApplicationException As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la fermeture des nouveaux fichiers de travail", ex)
                    windowsApplicationException.ErrorNumber = enuExceptionNumber.TestComplete_CloseNewFiles_Error
                    Trace.TraceError("Error : " & windowsApplicationException.ToString)
                    Call TraceHelp.FinTrace("TestComplete", "CloseNewFiles")
                    Throw windowsApplicationException
                End Try
            Finally
                wrkBook = Nothing
            End Try
            Call TraceHelp.FinTrace("TestComplete", "CloseNewFiles")
        End Sub

        ''' <summary>
        ''' Builds a warning message and returns ShowDialogAndWaitForManualAction as soon as any
        ''' workbook is open. The loop body returns on its first pass, so it only tests whether the
        ''' collection is empty. Ok is returned only when no workbook is open. The method closes
        ''' nothing itself.
        ''' </summary>
        Friend Shared Function CloseOtherFiles(ByVal resources As Client.Plugin.Base.V1.ResourceManager) As Client.Plugin.Base.AssignedUnit.ReadyState
            Dim wrkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
            Dim messageBoxContent As New Client.Plugin.Base.V1.Forms.MessageBoxContent

            Call TraceHelp.DebutTrace("TestComplete", "CloseOtherFiles")

            Try
                Try
                    For Each wrkBook In ApplicationManager.Application.Workbooks
                        With messageBoxContent
                            .Message = resources.GetStringValue("General_Message_AO")
                            .Title = resources.GetStringValue("MessageBox_Title_Warning")
                            .Buttons = Windows.Forms.MessageBoxButtons.OK
                            .Icon = Windows.Forms.MessageBoxIcon.Exclamation
                        End With
                        ' The end trace is written before the early Return, because no end trace
                        ' follows this function's Try block.
                        Call TraceHelp.FinTrace("TestComplete", "CloseOtherFiles", "ShowDialogAndWaitForManualAction")
                        Return New Client.Plugin.Base.AssignedUnit.ReadyState((Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction), messageBoxContent)
                    Next

                    Call TraceHelp.FinTrace("TestComplete", "CloseOtherFiles", "Ok")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
                    Call TraceHelp.FinTrace("TestComplete", "CloseOtherFiles")
                    Throw
                Catch ex As Exception
                    Dim windowsApplicationException As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la fermeture des fichiers perso utilisateurs", ex)
                    windowsApplicationException.ErrorNumber = enuExceptionNumber.TestComplete_CloseOtherFiles_Error
                    Trace.TraceError("Error : " & windowsApplicationException.ToString)
                    Call TraceHelp.FinTrace("TestComplete", "CloseOtherFiles")
                    Throw windowsApplicationException
                End Try
            Finally
                wrkBook = Nothing
            End Try
        End Function

        ''' <summary>
        ''' Closes, without saving, the first open workbook whose name matches sFileName with case
        ''' ignored and ".xlsx" removed. For example, "Budget.xlsx" matches sFileName "budget".
        ''' Replace removes ".xlsx" wherever it appears in the name, not only at the end.
        ''' </summary>
        Friend Shared Sub CloseFileName(ByVal sFileName As String)
            Dim wrkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
            Call TraceHelp.DebutTrace("TestComplete", "CloseFileName")
            Try
                Try
                    For Each wrkBook In ApplicationManager.Application.Workbooks
                        If wrkBook.Name.ToLower.Replace(".xlsx", "") = sFileName.ToLower Then
                            wrkBook.Close(False)
                            ' Stops after the first match, so only one workbook is closed even if
                            ' several names would match.
                            Exit For
                        End If
                    Next
                Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
                    Call TraceHelp.FinTrace("TestComplete", "CloseFileName")
                    Throw
                Catch ex As Exception
                    Dim windowsApplicationException As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la fermeture des nouveaux fichiers de travail", ex)
                    windowsApplicationException.ErrorNumber = enuExceptionNumber.TestComplete_CloseFileName_Error
                    Trace.TraceError("Error : " & windowsApplicationException.ToString)
                    Call TraceHelp.FinTrace("TestComplete", "CloseFileName")
                    Throw windowsApplicationException
                End Try
            Finally
                wrkBook = Nothing
            End Try
            Call TraceHelp.FinTrace("TestComplete", "CloseFileName")
        End Sub

        ''' <summary>
        ''' Checks whether the Excel application can be used. Ok falls through to an Ok result,
        ''' IsBusy returns a warning dialog state, and any other state returns Bypassed with no
        ''' message.
        ''' </summary>
        Friend Shared Function CommonTasks(ByVal resources As Client.Plugin.Base.V1.ResourceManager) As Client.Plugin.Base.AssignedUnit.ReadyState
            Dim sstateApplication As ApplicationManager.EnuApplicationSate
            Dim messageBoxContent As Client.Plugin.Base.V1.Forms.MessageBoxContent = Nothing
            Call TraceHelp.DebutTrace("TestComplete", "CommonTasks")
            Try
                sstateApplication = ApplicationManager.IsApplicationAlive()
                Select Case sstateApplication
                    ' Deliberately empty: control leaves the Select and reaches the Ok return
                    ' below.
                    Case ApplicationManager.EnuApplicationSate.Ok
                    Case ApplicationManager.EnuApplicationSate.IsBusy
                        messageBoxContent = New Client.Plugin.Base.V1.Forms.MessageBoxContent()
                        With messageBoxContent
                            .Message = resources.GetStringValue("General_Message_AL")
                            .Title = resources.GetStringValue("MessageBox_Title_Warning")
                            .Buttons = Windows.Forms.MessageBoxButtons.OK
                            .Icon = Windows.Forms.MessageBoxIcon.Exclamation
                        End With
                        Call TraceHelp.FinTrace("TestComplete", "CommonTasks", "ShowDialogAndWaitForManualAction")
                        Return New Client.Plugin.Base.AssignedUnit.ReadyState((Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction), messageBoxContent)
                    ' Covers every state that is neither Ok nor IsBusy, so the caller skips the
                    ' step without asking the user to act.
                    Case Else
                        Call TraceHelp.FinTrace("TestComplete", "CommonTasks", "None")
                        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Bypassed)
                End Select
                Call TraceHelp.FinTrace("TestComplete", "CommonTasks", "Ok")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
                Call TraceHelp.FinTrace("TestComplete", "CommonTasks")
                Throw
            Catch ex As Exception
                Dim windowsApplicationException As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode commune de pré-test d'une AU", ex)
                windowsApplicationException.ErrorNumber = enuExceptionNumber.TestComplete_CommonTasks_Error
                Trace.TraceError("Error : " & windowsApplicationException.ToString)
                Call TraceHelp.FinTrace("TestComplete", "CommonTasks")
                Throw windowsApplicationException
            End Try
        End Function

        ''' <summary>
        ''' Empties the working folder and the template folder. If either one fails, it returns a
        ''' warning dialog state that asks the user to act; otherwise it returns Ok.
        ''' </summary>
        Friend Shared Function CloseAllFilesInJalralorFolders(ByVal sPathWorkingfile As String, ByVal sPathTemplateFile As String, ByVal resources As Client.Plugin.Base.V1.ResourceManager) As Client.Plugin.Base.AssignedUnit.ReadyState
            Dim messageBoxContent As New Client.Plugin.Base.V1.Forms.MessageBoxContent
            Dim wrkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
            Call TraceHelp.DebutTrace("TestComplete", "CloseAllFilesInJalralorFolders")
            Try
                ' Or in VB does not short-circuit, so both folders are always emptied, even when
                ' the first one fails. Errors inside the folder clearing never reach the Catch
                ' blocks below, because DeleteComplete turns them into False.
                If Not DeleteComplete(sPathWorkingfile) Or Not DeleteComplete(sPathTemplateFile) Then
                    With messageBoxContent
                        .Message = resources.GetStringValue("General_Message_AO")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = Windows.Forms.MessageBoxButtons.OK
                        .Icon = Windows.Forms.MessageBoxIcon.Exclamation
                    End With

                    Call TraceHelp.FinTrace("TestComplete", "CloseAllFilesInJalralorFolders", "ShowDialogAndWaitForManualAction")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState((Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction), messageBoxContent)
                Else
                    Call TraceHelp.FinTrace("TestComplete", "CloseAllFilesInJalralorFolders", "Ok")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
                Call TraceHelp.FinTrace("TestComplete", "CloseAllFilesInJalralorFolders")
                Throw
            Catch ex As Exception
                Dim windowsApplicationException As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la fermeture de tous les fichiers utilisateurs des dossiers JALRALOR", ex)
                windowsApplicationException.ErrorNumber = enuExceptionNumber.Test_complete_CloseAllFilesInJalralorFolders_Error
                Trace.TraceError("Error : " & windowsApplicationException.ToString)
                Call TraceHelp.FinTrace("TestComplete", "CloseAllFilesInJalralorFolders")
                Throw windowsApplicationException
            End Try
        End Function

        ''' <summary>
        ''' Turns any exception from EmptyTheFolder into a False result with a warning trace. True
        ''' means the call finished without throwing.
        ''' </summary>
        Private Shared Function DeleteComplete(ByVal sPathFile As String) As Boolean
            Call TraceHelp.DebutTrace("TestComplete", "DeleteComplete")
            Try
                Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(sPathFile)
            Catch ex As Exception
                Trace.TraceWarning("Error EmptyTheFolder")
                Call TraceHelp.FinTrace("TestComplete", "DeleteComplete", "False")
                Return False
            End Try
            Call TraceHelp.FinTrace("TestComplete", "DeleteComplete", "True")
            Return True
        End Function

#End Region

    End Class
End Namespace
