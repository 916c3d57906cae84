' Holds one shared Excel automation instance and its OS process, and provides state checks and
' lifecycle calls over them. CreateNewApplication must run first: it starts a hidden Excel and
' identifies the new process by comparing process-id sums taken before and after. The other
' members then query or drive that instance. CloseApplication, also reached through Dispose,
' closes every workbook without saving, quits Excel and releases the COM object. Failures are
' traced, and most are rethrown as WindowsApplicationException carrying a number from
' enuExceptionNumber.
Imports Office = Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports System.Windows.Forms
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms

Namespace My.Component
    Friend NotInheritable Class ApplicationManager

#Region "Enumerations"
        ''' <summary>
        ''' Result of IsApplicationAlive; the shown code never returns None.
        ''' </summary>
        Friend Enum EnuApplicationSate As Integer
            [None] = 0
            NotCreated = 1
            HasExited = 2
            NotVisible = 3
            IsBusy = 4
            Ok = 5
        End Enum

#End Region

#Region "Champ"
        ''' <summary>
        ''' Set only by CreateNewApplication and cleared by CloseApplication, or by CreateNewApplication
        ''' when it fails. pioProcess is assigned alongside it and is never cleared.
        ''' </summary>
        Private Shared pioApplication As Microsoft.Office.Interop.Excel.Application
        Private Shared pioProcess As System.Diagnostics.Process
#End Region

#Region "Propriétés"
        Friend Shared ReadOnly Property Application() As Microsoft.Office.Interop.Excel.Application
            Get
                Return ApplicationManager.pioApplication
            End Get
        End Property

        Friend Shared ReadOnly Property getProcess() As System.Diagnostics.Process
            Get
                Return ApplicationManager.pioProcess
            End Get
        End Property
#End Region

#Region "Méthodes"
        ''' <summary>
        ''' Tests conditions in a fixed order and returns the first that holds: not created, process
        ''' exited, busy, hidden, then Ok. An unexpected exception on the way is wrapped with the
        ''' IsApplicationAlive error number.
        ''' </summary>
        Friend Shared Function IsApplicationAlive() As EnuApplicationSate
            Tools.TraceHelp.DebutTrace("ApplicationManager", "IsApplicationAlive")
            Try
                Tools.TraceHelp.FinTrace("ApplicationManager", "IsApplicationAlive", "NotCreated")
                If pioApplication Is Nothing Then
                    Return EnuApplicationSate.NotCreated
                Else
                    If pioProcess.HasExited Then
                        Tools.TraceHelp.FinTrace("ApplicationManager", "IsApplicationAlive", "HasExited")
                        Return EnuApplicationSate.HasExited
                    Else
                        If IsApplicationBusy() Then
                            Tools.TraceHelp.FinTrace("ApplicationManager", "IsApplicationAlive", "IsBusy")
                            Return EnuApplicationSate.IsBusy
                        Else
                            If pioApplication.Visible = False Then
                                Tools.TraceHelp.FinTrace("ApplicationManager", "IsApplicationAlive", "NotVisible")
                                Return EnuApplicationSate.NotVisible
                            Else
                                Tools.TraceHelp.FinTrace("ApplicationManager", "IsApplicationAlive", "Ok")
                                Return EnuApplicationSate.Ok
                            End If
                        End If
                    End If
                End If
            Catch ex As Exception
                Dim ouncatchedException As New WindowsApplicationException("Une erreur est survenue lors de la création de l'application interactive", ex)
                ouncatchedException.ErrorNumber = enuExceptionNumber.ApplicationManager_IsApplicationAlive_Error
                System.Diagnostics.Trace.TraceError("Error : " & ouncatchedException.ToString())
                Tools.TraceHelp.FinTrace("ApplicationManager", "IsApplicationAlive")
                Throw ouncatchedException
            End Try
        End Function

        ''' <summary>
        ''' Reads Excel's Ready flag and requires pioApplication to be set. A COMException from that
        ''' call counts as busy rather than as an error, so a rejected automation call is reported
        ''' as IsBusy by IsApplicationAlive.
        ''' </summary>
        Friend Shared Function IsApplicationBusy() As Boolean
            Tools.TraceHelp.DebutTrace("ApplicationManager", "IsApplicationBusy")
            Try
                If pioApplication.Ready Then
                    Tools.TraceHelp.FinTrace("ApplicationManager", "IsApplicationBusy", "False")
                    Return False
                Else
                    Tools.TraceHelp.FinTrace("ApplicationManager", "IsApplicationBusy", "True")
                    Return True
                End If
            Catch ex As System.Runtime.InteropServices.COMException
                Tools.TraceHelp.FinTrace("ApplicationManager", "IsApplicationBusy", "True")
                Return True
            Catch ex As Exception
                Dim ouncatchedException As New WindowsApplicationException("Une erreur est survenue lors de la création de l'application interactive", ex)
                ouncatchedException.ErrorNumber = enuExceptionNumber.ApplicationManager_IsApplicationBusy_Error
                System.Diagnostics.Trace.TraceError("Error : " & ouncatchedException.ToString())
                Tools.TraceHelp.FinTrace("ApplicationManager", "IsApplicationBusy")
                Throw ouncatchedException
            End Try
        End Function

        ''' <summary>
        ''' Does nothing when no instance exists. Otherwise it makes the instance visible and brings
        ''' its window forward through Activate.
        ''' </summary>
        Friend Shared Sub ShowApplication()
            Tools.TraceHelp.DebutTrace("ApplicationManager", "ShowApplication")
            If Object.Equals(pioApplication, Nothing) = False Then
                pioApplication.Visible = True
                Activate()
            End If
            Tools.TraceHelp.FinTrace("ApplicationManager", "ShowApplication")
        End Sub

        Friend Shared Sub HideApplication()
            Tools.TraceHelp.DebutTrace("ApplicationManager", "HideApplication")
            If Object.Equals(pioApplication, Nothing) = False Then
                pioApplication.Visible = False
            End If
            Tools.TraceHelp.FinTrace("ApplicationManager", "HideApplication")
        End Sub

        ''' <summary>
        ''' Workbooks are closed before Quit. The paired GC.Collect and WaitForPendingFinalizers
        ''' calls let runtime wrappers of COM objects obtained elsewhere be finalised, which
        ''' releases their references to Excel. A WindowsApplicationException, for example from
        ''' ReleaseObject, propagates. Any other error is only logged as a warning, and
        ''' pioApplication then keeps its value if the failure came before it was cleared.
        ''' </summary>
        Friend Shared Sub CloseApplication()
            Tools.TraceHelp.DebutTrace("ApplicationManager", "CloseApplication")
            Try
                CloseWorkbooks()
                GC.Collect()
                GC.WaitForPendingFinalizers()
                GC.Collect()
                GC.WaitForPendingFinalizers()
                If Object.Equals(pioApplication, Nothing) = False Then
                    pioApplication.Quit()
                    ReleaseObject(pioApplication)
                    pioApplication = Nothing
                End If
            Catch ex As WindowsApplicationException
                Tools.TraceHelp.FinTrace("ApplicationManager", "CloseApplication")
                Throw
            Catch ex As Exception
                System.Diagnostics.Trace.TraceWarning("Error : " & ex.Message)
                Tools.TraceHelp.FinTrace("ApplicationManager", "CloseApplication")
            Finally
                GC.Collect()
                GC.WaitForPendingFinalizers()
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try
            Tools.TraceHelp.FinTrace("ApplicationManager", "CloseApplication")
        End Sub

        ''' <summary>
        ''' Walks Workbooks from the last index down to 1, because each Close removes an item and
        ''' shifts the later indices; with 3 books it closes 3, then 2, then 1. Changes are
        ''' discarded. Any failure, including there being no instance, is logged as a warning, ends
        ''' the loop and is not propagated.
        ''' </summary>
        Private Shared Sub CloseWorkbooks()
            Tools.TraceHelp.DebutTrace("ApplicationManager", "CloseWorkbooks")
            Dim ioWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
            Dim i As Integer
            Try
                For i = pioApplication.Workbooks.Count To 1 Step -1
                    ioWorkbook = pioApplication.Workbooks.Item(i)
                    ioWorkbook.Close(False)
                    ioWorkbook = Nothing
                Next
            Catch ex As Exception
                System.Diagnostics.Trace.TraceWarning("Error : " & ex.Message)
                Tools.TraceHelp.FinTrace("ApplicationManager", "CloseWorkbooks")
            Finally
                ioWorkbook = Nothing
            End Try
            Tools.TraceHelp.FinTrace("ApplicationManager", "CloseWorkbooks")
        End Sub

        ''' <summary>
        ''' FinalReleaseComObject drops every runtime reference held by the wrapper at once. Nothing
        ''' and non-COM arguments are skipped, and release failures are wrapped with the
        ''' ReleaseObject error number.
        ''' </summary>
        Friend Shared Sub ReleaseObject(ByVal o As Object)
            Tools.TraceHelp.DebutTrace("ApplicationManager", "ReleaseObject")
            Try
                If Object.Equals(o, Nothing) = False AndAlso System.Runtime.InteropServices.Marshal.IsComObject(o) Then
                    System.Runtime.InteropServices.Marshal.FinalReleaseComObject(o)
                End If
            Catch ex As Exception
                Dim ouncatchedException As New WindowsApplicationException("Une erreur est survenue durant le déchargement d'un objet Interop", ex)
                ouncatchedException.ErrorNumber = enuExceptionNumber.ApplicationManager_ReleaseObject_Error
                System.Diagnostics.Trace.TraceError("Error : " & ex.Message)
                Tools.TraceHelp.FinTrace("ApplicationManager", "ReleaseObject")
                Throw ouncatchedException
            Finally
                o = Nothing
            End Try
            Tools.TraceHelp.FinTrace("ApplicationManager", "ReleaseObject")
        End Sub

        Friend Shared Sub Dispose()
            Tools.TraceHelp.DebutTrace("ApplicationManager", "Dispose")
            CloseApplication()
            Tools.TraceHelp.FinTrace("ApplicationManager", "Dispose")
        End Sub

        ''' <summary>
        ''' Takes the sum of same-session process ids for processName, creates Excel, and subtracts
        ''' to find the new process id. For example, before 1200+3400=4600, after 4600+5120=9720,
        ''' difference 5120. This identifies the process when exactly one matching process starts in
        ''' between. If the difference is not a live process id, GetProcessById throws, and the
        ''' catch quits and clears the new instance before wrapping the error.
        ''' </summary>
        Friend Shared Sub CreateNewApplication(ByVal processName As String)
            Tools.TraceHelp.DebutTrace("ApplicationManager", "CreateNewApplication")
            Try
                Dim iProcessClientID As Integer = 0

                iProcessClientID = GetTotalProcessID(processName)
                pioApplication = New Microsoft.Office.Interop.Excel.ApplicationClass()
                iProcessClientID = GetTotalProcessID(processName) - iProcessClientID

                ' Stays hidden until ShowApplication is called.
                pioApplication.Visible = False
                pioProcess = System.Diagnostics.Process.GetProcessById(iProcessClientID)
            Catch ex As Exception
                If Object.Equals(pioApplication, Nothing) = False Then
                    Try
                        pioApplication.Quit()
                    Catch
                    End Try
                    pioApplication = Nothing
                End If
                Dim ouncatchedException As New WindowsApplicationException("Une erreur est survenue durant l'initialisation de l'application interactive", ex)
                ouncatchedException.ErrorNumber = enuExceptionNumber.ApplicationManager_CreateNewApplication_Error
                System.Diagnostics.Trace.TraceError("Error : " & ouncatchedException.ToString())
                Tools.TraceHelp.FinTrace("ApplicationManager", "CreateNewApplication")
                Throw ouncatchedException
            End Try
            Tools.TraceHelp.FinTrace("ApplicationManager", "CreateNewApplication")
        End Sub
        ''' <summary>
        ''' Adds up the ids of local processes named processName that are in the caller's session,
        ''' so instances in other sessions leave the total unchanged. Returns 0 when none match.
        ''' </summary>
        Private Shared Function GetTotalProcessID(ByVal processName As String) As Integer
            Tools.TraceHelp.DebutTrace("ApplicationManager", "GetTotalProcessID")

            Dim iTotalProcessID As Integer = 0

            Dim processArray As Process() = Process.GetProcessesByName(processName, ".")
            Dim processResult As Process() = Array.FindAll(Of Process)(processArray, AddressOf findProcess)

            For Each oProcess As Process In processResult
                iTotalProcessID = iTotalProcessID + oProcess.Id
            Next

            Tools.TraceHelp.FinTrace("ApplicationManager", "GetTotalProcessID")
            Return iTotalProcessID
        End Function

        Private Shared Function findProcess(ByVal pProcess As Process) As Boolean
            Return pProcess.SessionId() = System.Diagnostics.Process.GetCurrentProcess.SessionId
        End Function

#End Region

#Region "Constructeur"
        ''' <summary>
        ''' Private, so the class is used only through its shared members.
        ''' </summary>
        Private Sub New()

        End Sub

#End Region

#Region "Méthodes Private"
        ''' <summary>
        ''' Compares Excel's ActivePrinter with the resource value meaning no printer is available.
        ''' On a match it returns ShowDialogAndGoToNextAU together with a warning message box
        ''' description for the caller to show; otherwise it returns Ok. An instance must already
        ''' exist.
        ''' </summary>
        Friend Shared Function IsPrinterExist(ByVal resources As Client.Plugin.Base.V1.ResourceManager) As ReadyState
            Dim omessageBoxContent As New Client.Plugin.Base.V1.Forms.MessageBoxContent()

            Tools.TraceHelp.DebutTrace("ApplicationManager", "IsPrinterExist")
            Try

                If Application.ActivePrinter = resources.GetStringValue("ActivePrinter_NotAvailable_Value") Then
                    With omessageBoxContent
                        .Message = resources.GetStringValue("General_Message_BA")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Exclamation
                    End With
                    Trace.TraceInformation("Retour : ShowDialogAndGoToNextAU")
                    Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndGoToNextAU, omessageBoxContent)
                Else
                    Tools.TraceHelp.FinTrace("ApplicationManager", "IsPrinterExist", "Ok")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                End If

            Catch orwaex As WindowsApplicationException
                Tools.TraceHelp.FinTrace("ApplicationManager", "IsPrinterExist")
                Throw
            Catch ex As Exception
                Dim ouncatchedException As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode de vérification sur l'existence d'une imprimante", ex)
                ouncatchedException.ErrorNumber = enuExceptionNumber.ApplicationManager_IsPrinterExist_Error
                System.Diagnostics.Trace.TraceError("Error : " & ouncatchedException.ToString())
                Tools.TraceHelp.FinTrace("ApplicationManager", "IsPrinterExist")
                Throw ouncatchedException
            End Try
        End Function

        ''' <summary>
        ''' Brings the Excel process to the foreground by process id and restores its window to
        ''' normal size. Every error is ignored, so a failed activation does not interrupt
        ''' ShowApplication.
        ''' </summary>
        Friend Shared Sub Activate()
            Tools.TraceHelp.DebutTrace("ApplicationManager", "Activate")

            Try
                AppActivate(pioProcess.Id)
                If Object.Equals(pioApplication, Nothing) = False Then
                    pioApplication.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlNormal
                End If
            Catch ex As Exception
            End Try
            Tools.TraceHelp.FinTrace("ApplicationManager", "Activate")
        End Sub
#End Region

        ''' <summary>
        ''' Numbers set on the WindowsApplicationException raised by each method, so callers can
        ''' tell which operation failed.
        ''' </summary>
        Friend Enum enuExceptionNumber As Integer
            ApplicationManager_IsApplicationAlive_Error = 2005780
            ApplicationManager_IsApplicationBusy_Error = 2005781
            ApplicationManager_ReleaseObject_Error = 2005782
            ApplicationManager_CreateNewApplication_Error = 2005783
            ApplicationManager_IsPrinterExist_Error = 2005784
        End Enum
    End Class
End Namespace
