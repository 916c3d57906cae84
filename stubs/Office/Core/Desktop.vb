' Stand-in for the Windows desktop (user32's top-level windows) as the plug-ins ask about it: there is no
' window manager on this machine, so the stand-in Office programs keep their windows here. A program's main
' window carries the handle its process reports (Process.MainWindowHandle); the dialog boxes (class "#32770",
' modal frame) its commands open get handles of their own, on top, owned by the window they were opened from.
' With no dialog open, nothing lies above the main window. The plug-ins' user32 declarations call these.
Imports System.Linq

Namespace Global.OfficeStandIn

    Public NotInheritable Class Desktop

        Private Class DesktopWindow
            Public Handle As IntPtr
            Public Owner As IntPtr
            Public ClassName As String
            Public Title As String
            Public Visible As Boolean = True
            Public ExStyle As Integer
            Public ShowState As Integer
            Public Buttons As New Dictionary(Of String, Action(Of IntPtr))
        End Class

        Public Const DialogClass As String = "#32770"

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
        Public Shared Sub AddMainWindow(ByVal hWnd As IntPtr, ByVal className As String, ByVal title As String)
            SyncLock pioWindows
                RemoveWindow(hWnd)
                pioWindows.Add(New DesktopWindow With {.Handle = hWnd, .ClassName = className, .Title = title})
            End SyncLock
        End Sub

        ''' <summary>Opens a dialog box owned by a window, on top of every window; its buttons open what they name.</summary>
        Public Shared Function OpenDialog(ByVal owner As IntPtr, ByVal title As String, Optional ByVal buttons As Dictionary(Of String, Action(Of IntPtr)) = Nothing) As IntPtr
            SyncLock pioWindows
                Dim oWindow As New DesktopWindow With {.Handle = New IntPtr(pioNextHandle), .Owner = owner, .ClassName = DialogClass, .Title = title, .ExStyle = 1}
                If buttons IsNot Nothing Then oWindow.Buttons = buttons
                pioNextHandle += 1
                pioWindows.Insert(0, oWindow)
                Return oWindow.Handle
            End SyncLock
        End Function

        ''' <summary>Presses a button of a dialog box (what the learner clicks).</summary>
        Public Shared Sub Click(ByVal hWnd As IntPtr, ByVal button As String)
            Dim oWindow As DesktopWindow = Find(hWnd)
            If oWindow Is Nothing OrElse Not oWindow.Buttons.ContainsKey(button) Then Throw New ArgumentException("No such button: " & button)
            oWindow.Buttons(button)(hWnd)
        End Sub

        ''' <summary>FindWindow: the top-most window of this class and title; IntPtr.Zero when none.</summary>
        Public Shared Function FindWindow(ByVal className As String, ByVal title As String) As IntPtr
            SyncLock pioWindows
                Dim oWindow As DesktopWindow = pioWindows.Find(Function(w) w.ClassName = className AndAlso w.Title = title)
                Return If(oWindow Is Nothing, IntPtr.Zero, oWindow.Handle)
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

        ' ---- user32 ----

        ''' <summary>EnumWindows: the top-level windows, top of the Z-order first, while the callback answers True.</summary>
        Public Shared Sub EnumWindows(ByVal callback As Func(Of IntPtr, Boolean))
            Dim oHandles As List(Of IntPtr)
            SyncLock pioWindows
                oHandles = pioWindows.Select(Function(w) w.Handle).ToList()
            End SyncLock
            For Each hWnd As IntPtr In oHandles
                If Not callback(hWnd) Then Exit For
            Next
        End Sub

        ''' <summary>GetWindow: GW_HWNDNEXT (2) is the window below, GW_HWNDPREV (3) the one above, GW_OWNER (4)
        ''' the owner; 0 when none.</summary>
        Public Shared Function GetWindow(ByVal hWnd As IntPtr, ByVal wCmd As Integer) As IntPtr
            SyncLock pioWindows
                Dim iIndex As Integer = pioWindows.FindIndex(Function(w) w.Handle = hWnd)
                If iIndex < 0 Then Return IntPtr.Zero
                If wCmd = 4 Then Return pioWindows(iIndex).Owner
                Dim iOther As Integer = If(wCmd = 3, iIndex - 1, If(wCmd = 2, iIndex + 1, -1))
                If iOther < 0 OrElse iOther >= pioWindows.Count Then Return IntPtr.Zero
                Return pioWindows(iOther).Handle
            End SyncLock
        End Function

        Public Shared Function GetParent(ByVal hWnd As IntPtr) As IntPtr
            Return GetWindow(hWnd, 4)
        End Function

        Public Shared Function GetWindowText(ByVal hWnd As IntPtr, ByVal lpString As System.Text.StringBuilder, ByVal cch As Integer) As Integer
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

        Public Shared Function GetClassName(ByVal hWnd As IntPtr, ByVal lpClassName As System.Text.StringBuilder, ByVal nMaxCount As Integer) As Integer
            Dim oWindow As DesktopWindow = Find(hWnd)
            If oWindow Is Nothing OrElse nMaxCount <= 0 Then Return 0
            Dim sText As String = oWindow.ClassName.Substring(0, Math.Min(oWindow.ClassName.Length, nMaxCount - 1))
            lpClassName.Clear().Append(sText)
            Return sText.Length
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

        ''' <summary>SendMessage: WM_CLOSE (&amp;H10) closes the window.</summary>
        Public Shared Function SendMessage(ByVal hWnd As IntPtr, ByVal Msg As Integer) As IntPtr
            If Msg = &H10 Then RemoveWindow(hWnd)
            Return IntPtr.Zero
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
