' Stand-in for the Windows desktop (user32's windows) as the plug-in asks about it: there is no window manager
' on this machine, so the stand-in Word application keeps its windows here. Its main window carries the handle
' its process reports (Process.MainWindowHandle), the dialog boxes it opens get handles of their own above it;
' with no dialog open, nothing lies above the main window. The plug-in's user32 declarations call these.
Namespace Global.WordStandIn

    Public NotInheritable Class Desktop

        Private Class DesktopWindow
            Public Handle As IntPtr
            Public Owner As IntPtr
            Public Title As String
            Public Visible As Boolean = True
            Public ExStyle As Integer
            Public ShowState As Integer
        End Class

        ''' <summary>The windows from the top of the Z-order down.</summary>
        Private Shared ReadOnly pioWindows As New List(Of DesktopWindow)
        Private Shared pioNextHandle As Integer = 1

        Private Sub New()
        End Sub

        Private Shared Function Find(ByVal hWnd As IntPtr) As DesktopWindow
            SyncLock pioWindows
                Return pioWindows.Find(Function(w) w.Handle = hWnd)
            End SyncLock
        End Function

        ''' <summary>Puts a program's main window on the desktop, at the bottom.</summary>
        Public Shared Sub AddMainWindow(ByVal hWnd As IntPtr, ByVal title As String)
            SyncLock pioWindows
                pioWindows.RemoveAll(Function(w) w.Handle = hWnd)
                pioWindows.Add(New DesktopWindow With {.Handle = hWnd, .Title = title})
            End SyncLock
        End Sub

        ''' <summary>Opens a dialog box (modal frame) owned by a window, on top of every window.</summary>
        Public Shared Function OpenDialog(ByVal owner As IntPtr, ByVal title As String) As IntPtr
            SyncLock pioWindows
                Dim oWindow As New DesktopWindow With {.Handle = New IntPtr(pioNextHandle), .Owner = owner, .Title = title, .ExStyle = 1}
                pioNextHandle += 1
                pioWindows.Insert(0, oWindow)
                Return oWindow.Handle
            End SyncLock
        End Function

        ''' <summary>Removes a window and the windows it owns.</summary>
        Public Shared Sub RemoveWindow(ByVal hWnd As IntPtr)
            SyncLock pioWindows
                For Each oOwned In pioWindows.FindAll(Function(w) w.Owner = hWnd AndAlso w.Handle <> hWnd)
                    RemoveWindow(oOwned.Handle)
                Next
                pioWindows.RemoveAll(Function(w) w.Handle = hWnd)
            End SyncLock
        End Sub

        Public Shared Function IsOpen(ByVal title As String) As Boolean
            SyncLock pioWindows
                Return pioWindows.Exists(Function(w) w.Title = title)
            End SyncLock
        End Function

        ' ---- user32 ----

        ''' <summary>GetWindow: GW_HWNDPREV (3) is the window above, GW_HWNDNEXT (2) the one below; 0 when none.</summary>
        Public Shared Function GetWindow(ByVal hWnd As IntPtr, ByVal wCmd As Integer) As IntPtr
            SyncLock pioWindows
                Dim iIndex As Integer = pioWindows.FindIndex(Function(w) w.Handle = hWnd)
                If iIndex < 0 Then Return IntPtr.Zero
                Dim iOther As Integer = If(wCmd = 3, iIndex - 1, If(wCmd = 2, iIndex + 1, -1))
                If iOther < 0 OrElse iOther >= pioWindows.Count Then Return IntPtr.Zero
                Return pioWindows(iOther).Handle
            End SyncLock
        End Function

        Public Shared Function GetWindowText(ByVal hWnd As IntPtr, ByVal lpString As Text.StringBuilder, ByVal cch As Integer) As Integer
            Dim oWindow As DesktopWindow = Find(hWnd)
            If oWindow Is Nothing OrElse cch <= 0 Then Return 0
            Dim sText As String = oWindow.Title.Substring(0, Math.Min(oWindow.Title.Length, cch - 1))
            lpString.Clear().Append(sText)
            Return sText.Length
        End Function

        Public Shared Function GetWindowTextLength(ByVal hWnd As IntPtr) As Integer
            Dim oWindow As DesktopWindow = Find(hWnd)
            Return If(oWindow Is Nothing, 0, oWindow.Title.Length)
        End Function

        ''' <summary>GetWindowLong: GWL_EXSTYLE (-20) gives the extended style (1 = WS_EX_DLGMODALFRAME).</summary>
        Public Shared Function GetWindowLong(ByVal hWnd As IntPtr, ByVal nIndex As Integer) As Integer
            Dim oWindow As DesktopWindow = Find(hWnd)
            Return If(oWindow Is Nothing OrElse nIndex <> -20, 0, oWindow.ExStyle)
        End Function

        Public Shared Function IsWindowVisible(ByVal hWnd As IntPtr) As Boolean
            Dim oWindow As DesktopWindow = Find(hWnd)
            Return oWindow IsNot Nothing AndAlso oWindow.Visible
        End Function

        Public Shared Function GetParent(ByVal hWnd As Integer) As IntPtr
            Dim oWindow As DesktopWindow = Find(New IntPtr(hWnd))
            Return If(oWindow Is Nothing, IntPtr.Zero, oWindow.Owner)
        End Function

        ''' <summary>SendMessage: WM_CLOSE (&amp;H10) closes the window.</summary>
        Public Shared Function SendMessage(ByVal hWnd As IntPtr, ByVal Msg As Integer) As Integer
            If Msg = &H10 Then RemoveWindow(hWnd)
            Return 0
        End Function

        Public Shared Function SetForegroundWindow(ByVal hWnd As IntPtr) As Boolean
            SyncLock pioWindows
                Dim oWindow As DesktopWindow = pioWindows.Find(Function(w) w.Handle = hWnd)
                If oWindow Is Nothing Then Return False
                pioWindows.Remove(oWindow)
                pioWindows.Insert(0, oWindow)
                Return True
            End SyncLock
        End Function

        ''' <summary>ShowWindow: records the show state (SW_SHOWMINIMIZED 2, SW_SHOWMAXIMIZED 3...).</summary>
        Public Shared Function ShowWindow(ByVal hWnd As IntPtr, ByVal nCmdShow As Integer) As Boolean
            Dim oWindow As DesktopWindow = Find(hWnd)
            If oWindow Is Nothing Then Return False
            Dim bWasVisible As Boolean = oWindow.Visible
            oWindow.ShowState = nCmdShow
            oWindow.Visible = nCmdShow <> 0
            Return bWasVisible
        End Function

    End Class

End Namespace
