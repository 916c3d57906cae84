Imports System.Text
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1

Namespace Tools
    ''' <summary>
    ''' Looks at the windows of the presentation program: its dialog boxes (class "#32770"), the
    ''' SmartArt text pane, and other programs' windows by title, through the user32 window calls.
    ''' </summary>
    Public Class DialogBox

        Private Const GW_HWNDNEXT As Integer = 2
        Private Const GW_OWNER As Integer = 4
        Private Const WM_CLOSE As Integer = &H10
        Private Shared pioResources As ResourceManager

        ' The user32 window calls, answered by the desktop the stand-in program keeps (this host has no window manager).
        Private Shared Sub EnumWindows(ByVal lpEnumFunc As Func(Of IntPtr, Boolean))
            OfficeStandIn.Desktop.EnumWindows(lpEnumFunc)
        End Sub
        Private Shared Function GetWindow(ByVal hWnd As IntPtr, ByVal wCmd As Integer) As IntPtr
            Return OfficeStandIn.Desktop.GetWindow(hWnd, wCmd)
        End Function
        Private Shared Function GetWindowText(ByVal hWnd As IntPtr, ByVal lpString As StringBuilder, ByVal cch As Integer) As Integer
            Return OfficeStandIn.Desktop.GetWindowText(hWnd, lpString, cch)
        End Function
        Private Shared Function GetClassName(ByVal hWnd As IntPtr, ByVal lpClassName As StringBuilder, ByVal nMaxCount As Integer) As Integer
            Return OfficeStandIn.Desktop.GetClassName(hWnd, lpClassName, nMaxCount)
        End Function
        Private Shared Function IsWindowVisible(ByVal hWnd As IntPtr) As Boolean
            Return OfficeStandIn.Desktop.IsWindowVisible(hWnd)
        End Function
        Private Shared Function SendMessage(ByVal hWnd As IntPtr, ByVal Msg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr
            Return OfficeStandIn.Desktop.SendMessage(hWnd, Msg)
        End Function

        ''' <summary>The component's strings (titles of the program's windows).</summary>
        Public Shared Property getResources() As ResourceManager
            Get
                Return pioResources
            End Get
            Set(ByVal value As ResourceManager)
                pioResources = value
            End Set
        End Property

        ''' <summary>The visible top-level windows with their class and title.</summary>
        Private Shared Function TopWindows() As List(Of Tuple(Of IntPtr, String, String))
            Dim oWindows As New List(Of Tuple(Of IntPtr, String, String))
            EnumWindows(Function(h)
                            If IsWindowVisible(h) Then
                                Dim sClass As New StringBuilder(256)
                                Dim sTitle As New StringBuilder(256)
                                GetClassName(h, sClass, sClass.Capacity)
                                GetWindowText(h, sTitle, sTitle.Capacity)
                                oWindows.Add(Tuple.Create(h, sClass.ToString(), sTitle.ToString()))
                            End If
                            Return True
                        End Function)
            Return oWindows
        End Function

        ''' <summary>True when a dialog box owned by the window hWnd is open.</summary>
        Public Function hasDialogBoxOpened(ByVal hWnd As IntPtr) As Boolean
            Return TopWindows().Exists(Function(w) w.Item2 = "#32770" AndAlso GetWindow(w.Item1, GW_OWNER) = hWnd)
        End Function

        ''' <summary>Closes the SmartArt text pane owned by hWnd, if open.</summary>
        Public Sub CloseEditTextSmartart(ByVal hWnd As IntPtr)
            For Each oWindow In TopWindows().Where(Function(w) GetWindow(w.Item1, GW_OWNER) = hWnd AndAlso w.Item2 <> "#32770" AndAlso w.Item3.Contains("SmartArt"))
                SendMessage(oWindow.Item1, WM_CLOSE, IntPtr.Zero, IntPtr.Zero)
            Next
        End Sub

        ''' <summary>True when a visible window of this class bears this title.</summary>
        Public Function IsWindowOpened(ByVal sClassName As String, ByVal sCaption As String) As Boolean
            Return TopWindows().Exists(Function(w) w.Item2 = sClassName AndAlso w.Item3 = sCaption)
        End Function

        ''' <summary>True when the window is visible.</summary>
        Public Function IsVisibleWindow(ByVal hWnd As IntPtr) As Boolean
            Return IsWindowVisible(hWnd)
        End Function

        ''' <summary>True when a word-processor window shows this document.</summary>
        Public Function IsWordDocumentOpened(ByVal sDocumentName As String) As Boolean
            Return TopWindows().Exists(Function(w) w.Item2 = "OpusApp" AndAlso w.Item3.StartsWith(IO.Path.GetFileNameWithoutExtension(sDocumentName), StringComparison.CurrentCultureIgnoreCase))
        End Function

        ''' <summary>Closes every dialog box owned by the window hWnd.</summary>
        Public Sub CloseAllPowerPointWindows(ByVal hWnd As IntPtr)
            For Each oWindow In TopWindows().Where(Function(w) w.Item2 = "#32770" AndAlso GetWindow(w.Item1, GW_OWNER) = hWnd)
                SendMessage(oWindow.Item1, WM_CLOSE, IntPtr.Zero, IntPtr.Zero)
            Next
        End Sub

    End Class
End Namespace
