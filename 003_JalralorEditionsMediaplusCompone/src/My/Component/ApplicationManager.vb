' Manages one PowerPoint instance driven through COM interop, keeping the Application object and
' its Windows process in shared fields that the methods use. CreateNewApplication starts
' PowerPoint and pairs it with the newest same-named process in the caller's session, while
' GetExistingProcess can fill the process field alone. IsApplicationAlive reports state by
' checking, in order, creation, process exit, open dialogs and visibility. CloseApplication and
' QuitApplication close presentations, quit, release the COM object and wait for the process to
' end. Methods that read pioProcess need one of the first two calls beforehand, and unexpected
' failures are rethrown as WindowsApplicationException carrying a number from enuExceptionNumber.
Option Explicit On
Imports System.Runtime.InteropServices
Imports Jalralor.Editions.Common.Exceptions
Imports System.Drawing.Printing
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms

Namespace My.Component
    '''-----------------------------------------------------------------------------
    ''' <summary>
    ''' Classe de gestion de l'application PowerPoint.Application
    ''' </summary>
    '''-----------------------------------------------------------------------------
    Friend NotInheritable Class ApplicationManager

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Numéros d'erreur de la classe
        ''' </summary>
        ''' -----------------------------------------------------------------------------
        Friend Enum enuExceptionNumber As Integer
            ''' <summary>
            ''' Each method whose name matches sets its number as ErrorNumber when it wraps an
            ''' unexpected exception; the numbers run from 2032061 to 2032065, and Init continues at
            ''' 2032066.
            ''' </summary>
            ApplicationManager_IsApplicationAlive_Error = 2032061
            ApplicationManager_IsApplicationBusy_Error = 2032062
            ApplicationManager_CreateNewApplication_Error = 2032063
            ApplicationManager_GetExistingProcess_Error = 2032064
            ApplicationManager_IsPrinterExist_Error = 2032065
        End Enum

        ''' <summary>
        ''' IsApplicationAlive returns these states, numbered 0 for None up to 5 for Ok; each non-Ok
        ''' value names the first check that failed.
        ''' </summary>
        Friend Enum EnuApplicationSate As Integer
            None = 0
            NotCreated
            HasExited
            NotVisible
            IsBusy
            Ok
        End Enum

#Region "Variables"
        ''' <summary>
        ''' Shared across the class: CreateNewApplication sets it, CloseApplication releases and
        ''' clears it, and Application exposes it to Init and InitComplete.
        ''' </summary>
        Private Shared pioApplication As Microsoft.Office.Interop.PowerPoint.Application
        ''' <summary>
        ''' CreateNewApplication or GetExistingProcess sets it, and only QuitApplication clears it;
        ''' IsApplicationAlive, IsApplicationBusy, Activate and QuitApplication read it, so one of
        ''' the setters must run before them.
        ''' </summary>
        Private Shared pioProcess As Process
        ''' <summary>
        ''' IsApplicationBusy and Activate each declare a local DialogBox with the same name, which
        ''' hides this field inside them.
        ''' </summary>
        Private Shared pioDialog As New DialogBox
#End Region

#Region "Properties"
        ''' <summary>
        ''' Propérite  d'accès à un objet Application
        ''' </summary>
        Friend Shared ReadOnly Property Application() As Microsoft.Office.Interop.PowerPoint.Application
            Get
                Return pioApplication
            End Get
        End Property

        ''' <summary>
        ''' Propriété d'accè au processus créé
        ''' </summary>
        Friend Shared ReadOnly Property getProcess() As Process
            Get
                Return pioProcess
            End Get
        End Property
#End Region

#Region "Methods"
        ''' <summary>
        ''' Vérifie que l'application est active
        ''' </summary>
        Friend Shared Function IsApplicationAlive() As EnuApplicationSate
            Trace.WriteLine("DEBUT function IsApplicationAlive")
            Trace.Indent()

            Try
                ' The order matters: a missing Application gives NotCreated before pioProcess is
                ' read, and an exited process is reported before the busy and visibility checks
                ' reach PowerPoint.
                If pioApplication Is Nothing Then Return EnuApplicationSate.NotCreated

                If pioProcess.HasExited Then
                    Trace.TraceInformation("Retour : HasExited")
                    Return EnuApplicationSate.HasExited
                End If

                ' The busy check comes before Visible, so an open dialog reports IsBusy even when
                ' the window is also hidden.
                If IsApplicationBusy() Then
                    Trace.TraceInformation("Retour : IsBusy")
                    Return EnuApplicationSate.IsBusy
                End If

                Try
                    If pioApplication.Visible = False Then
                        Trace.TraceInformation("Retour : NotVisible")
                        Return EnuApplicationSate.NotVisible
                    End If
                Catch ex As System.Runtime.InteropServices.COMException
                    Trace.TraceInformation("Retour : NotVisible")
                    Return EnuApplicationSate.NotVisible
                End Try

                Trace.TraceInformation("Retour : Ok")
                Return EnuApplicationSate.Ok

            Catch ex As Exception
                ' Any other failure, such as a pioProcess that is still Nothing once the
                ' Application exists, is wrapped with number 2032061 and rethrown.
                Dim myEx As New WindowsApplicationException("Une erreur est survenue lors de la création de l'application interactive", ex)
                myEx.ErrorNumber = enuExceptionNumber.ApplicationManager_IsApplicationAlive_Error
                Trace.TraceError("Error : " & myEx.ToString)
                Throw myEx
            Finally
                Trace.Unindent()
                Trace.WriteLine("FIN function IsApplicationAlive")
            End Try
        End Function

        ''' <summary>
        ''' Vérifie que l'application n'est pluos occupée
        ''' </summary>
        ''' <remarks>
        ''' Lorsque l'application est fermée, il y a une erreur, d'où la gestion de la COMException
        ''' </remarks>
        Friend Shared Function IsApplicationBusy() As Boolean
            Dim pioDialog As New DialogBox

            Trace.WriteLine("DEBUT function IsApplicationBusy")
            Trace.Indent()

            Try
                ' The edit-text window is handled first and the dialog test follows; each step is
                ' guarded by HasExited because the process can end between the two calls, and both
                ' work on PowerPoint's main window handle.
                If Not pioProcess.HasExited Then
                    pioDialog.CloseEditTextSmartart(pioProcess.MainWindowHandle)
                End If

                If Not pioProcess.HasExited Then
                    ' The method returns True as soon as the helper finds a dialog on the main
                    ' window; otherwise it falls through to False.
                    If pioDialog.hasDialogBoxOpened(pioProcess.MainWindowHandle) Then Return True
                End If

                Trace.TraceInformation("Retour : False")
                Return False

            Catch ex As System.Runtime.InteropServices.COMException
                ' A COM failure counts as busy, so IsApplicationAlive reports IsBusy instead of
                ' throwing.
                Return True

            Catch ex As Exception
                ' Any other exception is wrapped with number 2032062.
                Dim myEx As New WindowsApplicationException("Une erreur est survenue lors de la création de l'application interactive", ex)
                myEx.ErrorNumber = enuExceptionNumber.ApplicationManager_IsApplicationBusy_Error
                Trace.TraceError("Error : " & myEx.ToString)
                Throw myEx
            Finally
                Trace.Unindent()
                Trace.WriteLine("FIN function IsApplicationBusy")
                pioDialog = Nothing
            End Try
        End Function

        ''' <summary>
        ''' Affiche l'application
        ''' </summary>
        Friend Shared Sub ShowApplication()
        End Sub

        ''' <summary>
        ''' Masquer l'application
        ''' </summary>
        Friend Shared Sub HideApplication()
        End Sub

        ''' <summary>
        ''' Fermer l'application
        ''' </summary>
        Friend Shared Sub CloseApplication()
            Trace.WriteLine("DEBUT function CloseApplication")
            Trace.Indent()

            Try
                ' Presentations are closed before Quit; ClosePresentations only logs its own
                ' failures, so the shutdown always goes on.
                ClosePresentations()

                ' Two rounds of collecting and waiting let the finalizers of COM wrappers left by
                ' earlier calls run, so their references to PowerPoint are dropped before Quit.
                GC.Collect()
                GC.WaitForPendingFinalizers()
                GC.Collect()
                GC.WaitForPendingFinalizers()

                If Not pioApplication Is Nothing Then
                    Trace.TraceInformation("Quitte l'application si elle existe encore")
                    ' The steps run as Quit, then FinalReleaseComObject on the wrapper, then
                    ' clearing the field, so IsApplicationAlive reports NotCreated afterwards.
                    pioApplication.Quit()
                    ReleaseObject(pioApplication)
                    pioApplication = Nothing
                End If

            Catch ex As WindowsApplicationException
                ' An error that is already wrapped, such as one from ReleaseObject, passes up
                ' unchanged; any other error is logged as a warning and swallowed.
                Throw

            Catch ex As Exception
                Trace.TraceWarning("Error : " & ex.Message)

            Finally
                ' Collecting again after the release lets the last wrappers go, even when Quit
                ' failed.
                GC.Collect()
                GC.WaitForPendingFinalizers()
                GC.Collect()
                GC.WaitForPendingFinalizers()

                Trace.Unindent()
                Trace.WriteLine("FIN function CloseApplication")
            End Try
        End Sub

        Private Shared Sub ClosePresentations()
            Trace.WriteLine("DEBUT function ClosePresentations")
            Trace.Indent()

            Dim ActivePresentation As Microsoft.Office.Interop.PowerPoint.Presentation

            Try
                ' If pioApplication is Nothing, the enumeration throws and the Catch below logs it
                ' as a warning, so CloseApplication can call this method in any state.
                For Each ActivePresentation In pioApplication.Presentations
                    ActivePresentation.Close()
                    ActivePresentation = Nothing
                Next

            Catch ex As Exception
                Trace.TraceWarning("Error : " & ex.Message)

            Finally
                Trace.Unindent()
                Trace.WriteLine("FIN function CloseDocuments")
                ActivePresentation = Nothing
            End Try
        End Sub

        ''' <summary>
        ''' Libère un objet Interop de la mémoire
        ''' </summary>
        Friend Shared Sub ReleaseObject(ByVal o As Object)
            Trace.WriteLine("DEBUT function ReleaseObject")
            Trace.Indent()

            Try
                ' Nothing and non-COM objects are skipped; for a COM wrapper,
                ' FinalReleaseComObject drops every reference it holds at once.
                If Not o Is Nothing AndAlso System.Runtime.InteropServices.Marshal.IsComObject(o) Then
                    System.Runtime.InteropServices.Marshal.FinalReleaseComObject(o)
                End If
            Catch ex As Exception
                ' The failure is rethrown wrapped but with no error number set, and
                ' CloseApplication passes it through as it is.
                Dim myEx As New WindowsApplicationException("Une erreur est survenue durant le déchargement d'un objet Interop", ex)
                Throw myEx
            Finally
                Trace.Unindent()
                Trace.WriteLine("FIN function ReleaseObject")
                o = Nothing
            End Try
        End Sub

        ''' <summary>
        ''' Méthode de destruction de la classse
        ''' </summary>
        Friend Shared Sub Dispose()
            Trace.WriteLine("DEBUT function Dispose")
            ' This only shuts down the Application; pioProcess keeps its value until
            ' QuitApplication runs.
            CloseApplication()
            Trace.WriteLine("FIN function Dispose")
        End Sub

        ''' <summary>
        ''' Créer une nouvelle instance de l'application PowerPoint
        ''' </summary>
        Friend Shared Sub CreateNewApplication(ByVal processName As String)
            Dim iProcessID As Integer
            Trace.WriteLine("DEBUT function CreateNewApplication")
            Trace.Indent()

            Try
                iProcessID = 0
                iProcessID = GetTotalProcessID(processName)

                ' The COM Application is created first, and the lookup after it takes the
                ' latest-started same-named process in this session as PowerPoint's.
                pioApplication = New Microsoft.Office.Interop.PowerPoint.Application

                iProcessID = GetTotalProcessID(processName)
                pioProcess = Process.GetProcessById(iProcessID)

            Catch ex As Exception
                ' Any failure here, whether from COM creation or from the process lookup, is
                ' wrapped with number 2032063.
                Dim myEx As New WindowsApplicationException("Une erreur est survenue durant l'initialisation de l'application interactive", ex)
                myEx.ErrorNumber = enuExceptionNumber.ApplicationManager_CreateNewApplication_Error
                Trace.TraceError("Error : " & myEx.ToString)
                Throw myEx
            Finally
                Trace.Unindent()
                Trace.WriteLine("FIN function CreateNewApplication")
            End Try
        End Sub

        ''' <summary>
        ''' Récupère un processus actif de PowerPoint
        ''' </summary>
        Friend Shared Function GetExistingProcess(ByVal processName As String) As Process
            Dim iProcessID As Integer = 0

            Trace.WriteLine("DEBUT function GetExistingProcess")
            Trace.Indent()

            Try
                iProcessID = GetTotalProcessID(processName)
                ' When nothing matches, the earlier pioProcess is kept and returned, and that is
                ' Nothing if it was never set.
                If iProcessID > 0 Then
                    pioProcess = Process.GetProcessById(iProcessID)
                End If
                Return pioProcess
            Catch ex As Exception
                Dim myEx As New WindowsApplicationException("Une erreur est survenue durant la récupération d'un processus actif de PowerPoint", ex)
                myEx.ErrorNumber = enuExceptionNumber.ApplicationManager_GetExistingProcess_Error
                Trace.TraceError("Error : " & myEx.ToString)
                Throw myEx
            End Try
        End Function

        ''' <summary>
        ''' Retourne l'ID du processus crée avec le nom de processus passé en paramères
        ''' </summary>
        Private Shared Function GetTotalProcessID(ByVal processName As String) As Integer
            ' Only processes in the caller's session count, and the result is the ID of the one
            ' started last, which is PowerPoint's own right after it is created. None gives 0.
            TraceHelp.DebutTrace("ApplicationManager", "GetTotalProcessID")
            Dim pioProcessInstance() As Process

            Dim totalProcessId As Integer = 0
            ' The search covers the local machine only; the session filter and the sort by start
            ' time follow.
            pioProcessInstance = Process.GetProcessesByName(processName, ".")
            ' findProcess keeps only the processes in the caller's session.
            Dim processList() As Process = Array.FindAll(pioProcessInstance, AddressOf findProcess)
            ' The sort is by ascending start time, so the loop below ends on the newest process;
            ' for example, processes started in the order 40, 12, 73 leave 73.
            Array.Sort(processList, Function(p1, p2) p1.StartTime.CompareTo(p2.StartTime))

            For Each oProcess As Process In processList
                totalProcessId = oProcess.Id
            Next
            TraceHelp.FinTrace("ApplicationManager", "GetTotalProcessID")
            Return totalProcessId
        End Function

        ''' <summary>
        ''' Vérifie si l'application n'a pas été créée en session 0
        ''' </summary>
        ''' <param name="pProcess">Processus à tester</param>
        ''' <returns>Faux si l'application a été créé en session 0</returns>
        Private Shared Function findProcess(ByVal pProcess As Process) As Boolean
            ' A process in any other session, session 0 included, returns False and is dropped.
            Return pProcess.SessionId = Process.GetCurrentProcess.SessionId
        End Function

        ''' <summary>
        ''' Vérifie qu'une imprimante soit connectée
        ''' </summary>
        Friend Shared Function IsPrinterExist(ByVal resources As Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
            Dim oMessageBoxContent As New MessageBoxContent

            Trace.WriteLine("DEBUT function IsPrinterExist")
            Trace.Indent()

            Try
                ' With no installed printer, the method returns ShowDialogAndGoToNextAU together
                ' with a warning box built from resource strings; one printer or more gives Ok.
                If PrinterSettings.InstalledPrinters.Count = 0 Then
                    With oMessageBoxContent
                        .Message = resources.GetStringValue("General_Message_BA")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = System.Windows.Forms.MessageBoxButtons.OK
                        .Icon = System.Windows.Forms.MessageBoxIcon.Warning
                    End With

                    Trace.TraceInformation("Retour : ShowDialogAndGoToNextAU")
                    Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndGoToNextAU, oMessageBoxContent)
                End If

                Trace.TraceInformation("Retour : Ok")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            Catch ex As WindowsApplicationException
                Throw

            Catch ex As Exception
                ' Unexpected exceptions are wrapped with number 2032065.
                Dim myEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode de vérification sur l'existence d'une imprimante", ex)
                myEx.ErrorNumber = enuExceptionNumber.ApplicationManager_IsPrinterExist_Error
                Trace.TraceError("Error : " & myEx.ToString)
                Throw myEx

            Finally
                Trace.Unindent()
                Trace.WriteLine("FIN function IsPrinterExist")
            End Try
        End Function

        ''' <summary>
        ''' Affiche et active la fenêtre de PowerPoint
        ''' </summary>
        Friend Shared Sub Activate()
            Dim pioDialog As New DialogBox

            Trace.WriteLine("DEBUT function Activate")

            Try
                ' When an Application exists, it is activated and maximized through COM, and then
                ' AppActivate brings its process to the foreground by ID; any exception is
                ' dropped, and nothing is traced for it.
                If Not pioApplication Is Nothing Then
                    pioApplication.Activate()
                    pioApplication.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized

                    AppActivate(pioProcess.Id)
                End If

            Catch ex As Exception

            End Try
            Trace.WriteLine("FIN function Activate")
            pioDialog = Nothing
        End Sub

        ''' <summary>
        ''' Ferme l'application et tous les processus liés
        ''' </summary>
        Friend Shared Sub QuitApplication()
            Dim iProcessID As Integer

            Trace.WriteLine("DEBUT function QuitApplication")
            Trace.Indent()

            Try
                ' The ID is read before CloseApplication because the Process object is closed
                ' further down, while the ID is still needed for the final wait.
                iProcessID = pioProcess.Id
                CloseApplication()
                If Not pioProcess Is Nothing Then
                    pioProcess.Refresh()
                    ' WaitForExit has no timeout, so this call blocks until PowerPoint ends.
                    pioProcess.WaitForExit()
                    pioProcess.Close()

                    ' GetProcessById throws once the ID no longer exists, so the wait ends through
                    ' the Catch, which logs a warning.
                    While Not Process.GetProcessById(iProcessID) Is Nothing
                        System.Threading.Thread.Sleep(100)
                    End While
                End If

            Catch ex As Exception
                Trace.TraceWarning("Warning: " & ex.Message)

            Finally
                ' The field is cleared on every path, so GetExistingProcess or
                ' CreateNewApplication must run before the process is used again.
                pioProcess = Nothing
            End Try

            Trace.Unindent()
            Trace.WriteLine("FIN function QuitApplication")
        End Sub
#End Region

    End Class
End Namespace
