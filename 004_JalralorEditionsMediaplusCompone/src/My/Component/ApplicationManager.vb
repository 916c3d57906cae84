' Holds one shared Word automation instance and the process it runs in, for the whole component.
' CreateNewApplication has to run first: it sets both shared fields, which every other member
' reads. IsApplicationAlive and IsApplicationBusy report on that pair. ShowApplication,
' HideApplication and Activate drive the window, while CloseApplication, Dispose and
' QuitApplication tear it down, in growing order of finality. Failures are usually traced and
' wrapped in WindowsApplicationException tagged with an enuExceptionNumber code, and each method
' brackets its work with paired trace lines and indentation.
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools
Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Common.Exceptions
Imports Microsoft.Office.Interop.Word
Imports WordApp = Microsoft.Office.Interop.Word
Imports System.Threading
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base

Namespace My.Component

    Friend NotInheritable Class ApplicationManager

#Region " Variables "

        ''' <summary>
        ''' Enumération contenant les codes d'exceptions
        ''' </summary>
        ''' <remarks></remarks>
        Friend Enum enuExceptionNumber
            ''' <summary>
            ''' Only the first member is numbered, so the rest follow in sequence: IsApplicationBusy
            ''' 2021544, CreateNewApplication 2021545, IsPrinterExist 2021546.
            ''' </summary>
            ApplicationManager_IsApplicationAlive_Error = 2021543
            ApplicationManager_IsApplicationBusy_Error
            ApplicationManager_CreateNewApplication_Error
            ApplicationManager_IsPrinterExist_Error
        End Enum

        ''' <summary>
        ''' Différents état de l'application
        ''' </summary>
        ''' <remarks></remarks>
        Friend Enum EnuApplicationSate
            ''' <summary>
            ''' IsApplicationAlive can return every member except None.
            ''' </summary>
            None
            NotCreated
            HasExited
            NotVisible
            IsBusy
            Ok
        End Enum

        ''' <summary>Application instanciée</summary>
        Private Shared pioApplication As WordApp.Application

        ''' <summary>Process de l'application associée</summary>
        Private Shared pioProcess As Process

#End Region

#Region " Propriétés "

        ''' <summary>
        ''' Propriétés de la classe
        ''' retourne l'objet de type Word.Application
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Shared ReadOnly Property Application() As WordApp.Application
            Get
                Return pioApplication
            End Get
        End Property

        ''' <summary>
        ''' Propriétés de la classe
        ''' retourne l'objet de type Process
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Shared ReadOnly Property getProcess() As Process
            Get
                Return pioProcess
            End Get
        End Property

#End Region

#Region " Méthodes "
        ''' <summary>
        ''' Test si l'application existe et est viable
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Shared Function IsApplicationAlive() As ApplicationManager.EnuApplicationSate
            Trace.WriteLine("DEBUT function IsApplicationAlive")
            Trace.Indent()
            Try

                ' The checks run in a fixed order and the first match wins, so a hidden Word
                ' instance with an open dialog reports IsBusy, not NotVisible.
                If pioApplication Is Nothing Then
                    Return ApplicationManager.EnuApplicationSate.NotCreated
                End If

                ' If Word's process is gone, the COM checks that follow are never attempted.
                If pioProcess.HasExited Then
                    Trace.TraceInformation("Retour : HasExited")
                    Return ApplicationManager.EnuApplicationSate.HasExited
                End If

                If IsApplicationBusy() Then
                    Trace.TraceInformation("Retour : IsBusy")
                    Return ApplicationManager.EnuApplicationSate.IsBusy
                End If

                If Not (pioApplication.Visible) Then
                    Trace.TraceInformation("Retour : NotVisible")
                    Return ApplicationManager.EnuApplicationSate.NotVisible
                End If

                Trace.TraceInformation("Retour : Ok")
                Return ApplicationManager.EnuApplicationSate.Ok

            Catch ex As Exception
                ' Any failure here, including one raised from IsApplicationBusy, is wrapped again
                ' with this method's code.
                Dim wioEx As New WindowsApplicationException("Une erreur est survenue lors de la création de l'application interactive", ex)
                wioEx.ErrorNumber = ApplicationManager.enuExceptionNumber.ApplicationManager_IsApplicationAlive_Error
                Trace.TraceError("Error : " & wioEx.ToString)
                Throw wioEx
            Finally
                Trace.Unindent()
                Trace.WriteLine("FIN function IsApplicationAlive")
            End Try
        End Function

        ''' <summary>
        ''' Test si une case de dialogue est présente sous le projet est enclenché sous word
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Shared Function IsApplicationBusy() As Boolean
            Dim wioDialogBox As New DialogBox
            Trace.WriteLine("DEBUT function IsApplicationBusy")
            Trace.Indent()
            Try
                ' DialogBox is handed Word's main window handle only while the process still runs.
                ' HasExited is tested again before asking whether a dialog is open, because the
                ' process can end in between.
                If Not pioProcess.HasExited Then
                    wioDialogBox.CloseEditTextSmartart(pioProcess.MainWindowHandle)
                End If
                If Not pioProcess.HasExited AndAlso wioDialogBox.hasDialogBoxOpened Then
                    Trace.TraceInformation("Retour : True")
                    Return True
                Else
                    Trace.TraceInformation("Retour : False")
                    Return False
                End If
            Catch ex As System.Runtime.InteropServices.COMException
                ' A COM error while probing is reported as busy instead of being raised, so
                ' callers treat an unresponsive Word the same as one showing a dialog.
                Return True
            Catch ex As Exception
                Dim wioex As New WindowsApplicationException("Une erreur est survenue lors de la création de l'application interactive", ex)
                wioex.ErrorNumber = ApplicationManager.enuExceptionNumber.ApplicationManager_IsApplicationBusy_Error
                Trace.TraceError("Error : " & wioex.ToString)
                Throw wioex
            Finally
                Trace.Unindent()
                Trace.WriteLine("FIN function IsApplicationBusy")
                wioDialogBox = Nothing
            End Try
        End Function

        ''' <summary>
        ''' Cette méthode permet de rendre visible l'application
        ''' </summary>
        ''' <remarks></remarks>
        Friend Shared Sub ShowApplication()
            Trace.WriteLine("DEBUT function ShowApplication")
            If Not pioApplication Is Nothing Then
                pioApplication.Visible = True
                ' Activate runs only after Visible is set, so the window it brings forward and
                ' maximises is already shown.
                Activate()
            End If
            Trace.WriteLine("FIN function ShowApplication")
        End Sub

        ''' <summary>
        ''' Cette méthode permet de rendre invisible l'application
        ''' </summary>
        ''' <remarks></remarks>
        Friend Shared Sub HideApplication()
            Trace.WriteLine("DEBUT function HideApplication")
            If Not pioApplication Is Nothing Then
                pioApplication.Visible = False
            End If
            Trace.WriteLine("FIN function HideApplication")
        End Sub

        ''' <summary>
        ''' Cette méthode permet de fermer l'application
        ''' </summary>
        ''' <remarks></remarks>
        Friend Shared Sub CloseApplication()
            Trace.WriteLine("DEBUT function CloseApplication")
            Trace.Indent()
            Try
                ' Documents are closed before Quit, and without saving, so Word has no unsaved
                ' work to prompt about.
                CloseDocuments()
                ' Suppression des variables temporaires
                GC.Collect()
                GC.WaitForPendingFinalizers()
                GC.Collect()
                GC.WaitForPendingFinalizers()

                If pioApplication IsNot Nothing Then
                    Trace.TraceInformation("Quitte l'application si elle existe encore")
                    pioApplication.Quit()
                    ReleaseObject(pioApplication)
                    pioApplication = Nothing
                End If
            Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
                ' Exceptions already wrapped by this component keep propagating. Any other error
                ' is only logged as a warning, so closing does not fail the caller.
                Throw
            Catch ex As Exception
                Trace.TraceWarning("Error : " & ex.Message)
            Finally
                ' Suppression des variables temporaires
                GC.Collect()
                GC.WaitForPendingFinalizers()
                GC.Collect()
                GC.WaitForPendingFinalizers()
                Trace.Unindent()
                Trace.WriteLine("FIN function CloseApplication")
            End Try
        End Sub

        ''' <summary>
        ''' Fermeture des documents ouverts
        ''' </summary>
        ''' <remarks></remarks>
        Private Shared Sub CloseDocuments()
            Dim wioDocs As Document
            Dim j As Integer
            Trace.WriteLine("DEBUT function CloseDocuments")
            Trace.Indent()
            Try
                'Fermeture des documents
                For j = pioApplication.Documents.Count To 1 Step -1      ' parcourt de la collection de documents
                    wioDocs = pioApplication.Documents.Item(j)
                    wioDocs.Close(False)                    ' fermeture du document
                    wioDocs = Nothing
                Next
            Catch ex As Exception
                Trace.TraceWarning("Error : " & ex.Message)
            Finally
                Trace.Unindent()
                Trace.WriteLine("FIN function CloseDocuments")
                wioDocs = Nothing
            End Try
        End Sub

        ''' <summary>
        ''' Cette méthode permet de fermer et décharger de la mémoie un objet Interop
        ''' </summary>
        ''' <param name="o">Objet Interop à décharger</param>
        ''' <remarks></remarks>
        Friend Shared Sub ReleaseObject(ByVal o As Object)
            Trace.WriteLine("DEBUT function ReleaseObject")
            Trace.Indent()
            Try
                If o IsNot Nothing Then
                    ' IsComObject and FinalReleaseComObject are called on pioApplication, not on
                    ' the argument o, which only decides whether the release happens.
                    If System.Runtime.InteropServices.Marshal.IsComObject(pioApplication) Then System.Runtime.InteropServices.Marshal.FinalReleaseComObject(pioApplication)
                End If
            Catch ex As Exception
                Dim wioEx As New WindowsApplicationException("Une erreur est survenue durant le déchargement d'un objet Interop", ex)
                Trace.TraceError("Error : " & ex.Message)
                Throw wioEx
            Finally
                Trace.Unindent()
                Trace.WriteLine("FIN function ReleaseObject")
                o = Nothing
            End Try
        End Sub

        ''' <summary>
        ''' Cette méthode permet de vider la mémoire des valeurs du Component
        ''' Appel la méthode de fermeture de l'application
        ''' </summary>
        ''' <remarks></remarks>
        Friend Shared Sub Dispose()
            ' Dispose adds nothing but trace lines around CloseApplication.
            Trace.WriteLine("DEBUT function Dispose")
            CloseApplication()
            Trace.WriteLine("FIN function Dispose")
        End Sub

        ''' <summary>
        ''' Cette méthode permet de générer une nouvelle instance de l'application à partir du nom du processus
        ''' </summary>
        ''' <param name="processName">Nom du processus associé à l'application</param>
        ''' <remarks></remarks>
        Friend Shared Sub CreateNewApplication(ByVal processName As String)
            Trace.WriteLine("DEBUT function CreateNewApplication")
            Trace.Indent()
            Try
                Dim iProcessID As Integer = 0
                ' Finds Word's process id by difference: the ids of same-named processes in this
                ' session are summed before and after the Application is created. For example,
                ' 4600 before and 9720 after gives 5120. This equals the new process's id only
                ' when exactly one such process starts in between and none ends.
                iProcessID = GetTotalProcessID(processName)
                pioApplication = New WordApp.Application
                iProcessID = GetTotalProcessID(processName) - iProcessID
                ' The new instance is hidden right after creation, and ShowApplication makes it
                ' visible later.
                pioApplication.Visible = False
                pioProcess = Process.GetProcessById(iProcessID)
            Catch ex As Exception
                Dim wioex As New WindowsApplicationException("Une erreur est survenue durant l'initialisation de l'application interactive", ex)
                wioex.ErrorNumber = ApplicationManager.enuExceptionNumber.ApplicationManager_CreateNewApplication_Error
                Trace.TraceError("Error : " & wioex.ToString)
                Throw wioex
            Finally
                Trace.Unindent()
                Trace.WriteLine("FIN function CreateNewApplication")
            End Try
        End Sub

        ''' <summary>
        ''' Cette méthode permet de connaitre l'ID d'un processus
        ''' </summary>
        ''' <param name="processName">Nom du processus</param>
        ''' <remarks></remarks>
        Private Shared Function GetTotalProcessID(ByVal processName As String) As Integer
            TraceHelp.DebutTrace("ApplicationManager", "GetTotalProcessID")
            Dim iTotalPID As Integer = 0

            ' "." means the local machine.
            Dim currentProcess() As Process = Process.GetProcessesByName(processName, ".")

            Dim currentProcessSession As Process() = Array.FindAll(currentProcess, New Predicate(Of Process)(AddressOf findProcess))

            Dim oProcess As Process
            For Each oProcess In currentProcessSession
                iTotalPID += oProcess.Id
            Next

            TraceHelp.FinTrace("ApplicationManager", "GetTotalProcessID")
            Return iTotalPID
        End Function

        ''' <summary>
        ''' Keeps only processes in the current user's session, so Word instances of other sessions
        ''' on the same machine stay out of the id sums.
        ''' </summary>
        Private Shared Function findProcess(ByVal pProcess As Process) As Boolean
            Return (pProcess.SessionId = Process.GetCurrentProcess.SessionId)
        End Function


        ''' <summary>
        ''' Private and empty, so the class cannot be created; all of its state and behaviour is
        ''' shared.
        ''' </summary>
        Private Sub New()

        End Sub

        ''' <summary>
        ''' Vérifie l'existence d'une imprimante active
        ''' </summary>
        ''' <remarks></remarks>
        Friend Shared Function IsPrinterExist(ByVal resources As V1.ResourceManager) As AssignedUnit.ReadyState
            Dim oContent As New V1.Forms.MessageBoxContent
            Trace.WriteLine("DEBUT function IsPrinterExist")
            Trace.Indent()
            Try
                ' No printer is detected by comparing ActivePrinter with the resource
                ' "ActivePrinter_NotAvailable_Value". On a match the caller gets a warning message
                ' box content and the ShowDialogAndGoToNextAU state instead of an exception.
                If Application.ActivePrinter = resources.GetStringValue("ActivePrinter_NotAvailable_Value") Then
                    With oContent
                        .Message = resources.GetStringValue("General_Message_BA")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Warning
                    End With
                    Trace.TraceInformation("Retour : ShowDialogAndGoToNextAU")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndGoToNextAU, oContent)
                Else
                    Trace.TraceInformation("Retour : Ok")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.OK)
                End If
            Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
                Throw
            Catch ex As Exception
                Dim wioEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode de vérification sur l'existence d'une imprimante", ex)
                wioEx.ErrorNumber = ApplicationManager.enuExceptionNumber.ApplicationManager_IsPrinterExist_Error
                Trace.TraceError("Error : " & wioEx.ToString)
                Throw wioEx
            Finally
                Trace.Unindent()
                Trace.WriteLine("FIN function IsPrinterExist")
            End Try
        End Function

        ''' <summary>
        ''' Active l'instance de l'application
        ''' </summary>
        ''' <remarks></remarks>
        Friend Shared Sub Activate()
            Dim wioDialogBox As New DialogBox
            Trace.WriteLine("DEBUT function Activate")
            Try
                ' AppActivate uses the captured process id. Any failure, here or while maximising,
                ' is swallowed without a trace so activation never interrupts the caller.
                AppActivate(pioProcess.Id)
                If Not pioApplication Is Nothing Then
                    pioApplication.WindowState = WdWindowState.wdWindowStateMaximize
                End If
            Catch ex As Exception
            End Try
            Trace.WriteLine("FIN function Activate")
            wioDialogBox = Nothing
        End Sub

        ''' <summary>
        ''' Ferme l'application
        ''' </summary>
        ''' <remarks></remarks>
        Friend Shared Sub QuitApplication()
            Trace.WriteLine("DEBUT function QuitApplication")
            Trace.Indent()

            Try
                ' The id is read before CloseApplication and pioProcess.Close, because the Process
                ' object can no longer give its id once closed.
                Dim intProcessId As Integer = pioProcess.Id

                CloseApplication()
                If (Not pioProcess Is Nothing) Then
                    ' Fermeture du processus
                    pioProcess.Refresh()
                    ' Blocks with no timeout until Word's process ends after Quit.
                    pioProcess.WaitForExit()
                    pioProcess.Close()

                    ' GetProcessById throws once no process with that id is running, so the loop
                    ' ends through the Catch, which records it as a warning.
                    While (Not Process.GetProcessById(intProcessId) Is Nothing)
                        Threading.Thread.Sleep(100)
                    End While
                End If
            Catch ex As Exception
                Trace.TraceWarning("Warning: " & ex.Message)
            End Try

            Trace.Unindent()
            Trace.WriteLine("FIN function QuitApplication")
        End Sub
#End Region

    End Class
End Namespace
