Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports System.Text
Imports System.Runtime.InteropServices

Namespace Tools

  ''' <summary>
  ''' Finds Word dialog windows by walking sibling windows in Z-order and matching their title text.
  ''' The titles come from getResources, which must be set before any method that reads a title, or
  ''' the call fails on a null reference.
  ''' </summary>
  Public Class DialogBox


    ''' <summary>
    ''' Ressource Manager
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared pioResources As ResourceManager

#Region "APIs needed to detect and close a Dialog Box"

    ''' <summary>
    ''' The GetWindow function retrieves a handle to a window 
    ''' that has the specified relationship (Z-Order or Owner) to the specified window.
    ''' </summary>
    ''' <param name="hWnd">Handle to a window. The window handle retrieved is relative to this window, based on the value of the wCmd parameter.</param>
    ''' <param name="wCmd">Specifies the relationship between the specified window and the window whose handle is to be retrieved. This parameter can be one of the following values.</param>
    ''' <returns>If the function succeeds, the return value is a window handle. If no window exists with the specified relationship to the specified window, the return value is NULL.
    ''' To get extended error information, call GetLastError.</returns>
    ''' <remarks></remarks>
    Private Shared Function GetWindow(ByVal hWnd As IntPtr, ByVal wCmd As Integer) As IntPtr
      Return OfficeStandIn.Desktop.GetWindow(hWnd, wCmd)
    End Function

    ''' <summary>
    ''' The GetWindowText function copies the text of the specified window's title bar (if it has one) into a buffer. If the specified window is a control, the text of the control is copied.
    ''' </summary>
    ''' <param name="hwnd">Handle to the window or control containing the text. </param>
    ''' <param name="lpString">Pointer to the buffer that will receive the text.</param>
    ''' <param name="cch">Maximum number of characters to copy to the buffer, including the null character. If the text exceeds this limit, it is truncated.</param>
    ''' <returns>If the function succeeds, the return value is the length, in characters, of the copied string, not including the terminating null character.
    ''' If the window has no title bar or text, if the title bar is empty, or if the window or control handle is invalid, the return value is zero. To get extended error information, call GetLastError.
    ''' This function cannot retrieve the text of an edit control in another application.</returns>
    ''' <remarks>GetWindowText</remarks>
    Private Shared Function GetWindowText(ByVal hwnd As IntPtr, ByVal lpString As System.Text.StringBuilder, ByVal cch As Int32) As Int32
      Return OfficeStandIn.Desktop.GetWindowText(hwnd, lpString, cch)
    End Function

    ''' <summary>
    ''' The GetWindowTextLength function retrieves the length, in characters, of the specified window's title bar text (if the window has a title bar). 
    ''' If the specified window is a control, the function retrieves the length of the text within the control.
    ''' </summary>
    ''' <param name="hwnd">Handle to the window or control.</param>
    ''' <returns>If the function succeeds, the return value is the length, in characters, of the text.Under certain conditions, this value may actually be greater than the length of the text.
    '''For more information, see the following Remarks section. </returns>
    ''' <remarks>GetWindowTextLength</remarks>
    Private Shared Function GetWindowTextLength(ByVal hwnd As IntPtr) As Int32
      Return OfficeStandIn.Desktop.GetWindowTextLength(hwnd)
    End Function

    ''' <summary>
    ''' The GetWindowLong function retrieves information about the specified window. The function also retrieves the 32-bit (long) value at the specified offset into the extra window memory.
    ''' </summary>
    ''' <param name="hWnd">Handle to the window and, indirectly, the class to which the window belongs.</param>
    ''' <param name="nIndex">Specifies the zero-based offset to the value to be retrieved. Valid values are in the range zero through the number of bytes of extra window memory, minus the size of an integer. 
    ''' To retrieve any other value, specify one of the following values.</param>
    ''' <returns>If the function succeeds, the return value is the requested value. 
    ''' If the function fails, the return value is zero. To get extended error information, call GetLastError.</returns>
    ''' <remarks></remarks>
    Private Shared Function GetWindowLong(ByVal hWnd As IntPtr, ByVal nIndex As Integer) As Integer
      Return OfficeStandIn.Desktop.GetWindowLong(hWnd, nIndex)
    End Function

    ''' <summary>
    ''' The IsWindowVisible function retrieves the visibility state of the specified window.
    ''' </summary>
    ''' <param name="hwnd">Handle to the window to be tested.</param>
    ''' <returns>If the specified window, its parent window, its parent's parent window, and so forth, have the WS_VISIBLE style, the return value is nonzero. 
    ''' Otherwise, the return value is zero. Because the return value specifies whether the window has the WS_VISIBLE style, it may be nonzero even if the window is totally obscured by other windows.</returns>
    ''' <remarks></remarks>
    Private Shared Function IsWindowVisible(ByVal hwnd As IntPtr) As Boolean
      Return OfficeStandIn.Desktop.IsWindowVisible(hwnd)
    End Function

    ''' <summary>
    ''' The GetParent function retrieves the handle to the specified window's parent or owner.
    ''' </summary>
    ''' <param name="hWnd">Handle to the window whose parent window handle is to be retrieved.</param>
    ''' <returns>If the window is a child window, the return value is a handle to the parent window.
    ''' If the window is an owned window, the return value is a handle to the owner window.If the function succeeds, the return value is the handle to the parent or owner window. 
    ''' If the window has no parent or owner, the return value is NULL. To get extended error information, call GetLastError.</returns>
    ''' <remarks></remarks>
    Private Shared Function GetParent(ByVal hWnd As Int32) As IntPtr
      Return OfficeStandIn.Desktop.GetParent(hWnd)
    End Function

    ''' <summary>
    ''' The SendMessage function sends the specified message to a window or windows. It calls the window procedure for the specified window and does not return until the window procedure has processed the message.
    ''' </summary>
    ''' <param name="hWnd">Handle to the window whose window procedure will receive the message. 
    ''' If this parameter is HWND_BROADCAST (0xffff), the message is sent to all top-level windows in the system, including disabled or invisible unowned windows, 
    ''' overlapped windows, and pop-up windows; but the message is not sent to child windows.</param>
    ''' <param name="Msg">Specifies the message to be sent.</param>
    ''' <returns>The return value specifies the result of the message processing; it depends on the message sent.</returns>
    ''' <remarks></remarks>
    Private Shared Function SendMessage(ByVal hWnd As IntPtr, _
                                      ByVal Msg As Int32, _
                                      ByVal wParam As IntPtr, _
                                      ByVal lParam As IntPtr) As Int32
      Return OfficeStandIn.Desktop.SendMessage(hWnd, Msg)
    End Function

    ''' <summary>
    ''' The SetForegroundWindow function puts the thread that created the specified window into the foreground and activates the window. 
    ''' Keyboard input is directed to the window, and various visual cues are changed for the user. The system assigns a slightly higher 
    ''' priority to the thread that created the foreground window than it does to other threads.
    ''' </summary>
    ''' <param name="hWnd">Handle to the window that should be activated and brought to the foreground.</param>
    ''' <returns>If the window was brought to the foreground, the return value is true.</returns>
    ''' <remarks></remarks>
    Private Shared Function SetForegroundWindow(ByVal hWnd As IntPtr) As Boolean
      Return OfficeStandIn.Desktop.SetForegroundWindow(hWnd)
    End Function

#End Region

#Region "Public function Dialog Box"
    ''' <summary>
    ''' Return true if DialogBox Find/Replace or Spelling opened
    ''' </summary>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    Public Function hasDialogBoxOpened() As Boolean
      'Dialog Box
      Dim hwndGW As IntPtr
      Dim WordHandle As IntPtr
      Dim style As Integer
      Dim sTitle As String = ""
      ' Process caches MainWindowHandle; Refresh drops the cached value so a handle read before a
      ' window change is not reused.
      My.Component.ApplicationManager.getProcess.Refresh()
      WordHandle = My.Component.ApplicationManager.getProcess.MainWindowHandle

      ' Obtient le handle de la Premiere fenetre
      hwndGW = GetWindow(WordHandle, 3)
      ' Boucle sur les autres fenetres
      Do Until hwndGW.ToInt32() = 0
        ' GetWindow with 3 (GW_HWNDPREV) steps toward the top of the Z-order, so only windows
        ' above Word's main window are visited; a zero handle ends the walk.
        sTitle = GetText(hwndGW)

        ' Windows without title text are skipped, since GetText gives "" both for them and for
        ' handles it rejects.
        If sTitle <> "" Then
          If IsWindowVisible(hwndGW) = True Then
            ' -20 is GWL_EXSTYLE; bit 1 is WS_EX_DLGMODALFRAME, so only windows with a dialog
            ' frame go on to the title check.
            style = GetWindowLong(hwndGW, -20)
            If CType(style And 1, Boolean) Then

              '' Find/Replace or look for a specific box of Word
              If IsWordWindow(WordHandle, hwndGW, getResources.GetStringValue("FindDialogBoxName")) Or IsWordWindow(WordHandle, hwndGW, getResources.GetStringValue("SpellingDialogBoxName")) Then
                ' Returns on the first match; either resource title is enough.
                Return True
              End If

            End If
          End If
        End If
        hwndGW = GetWindow(hwndGW, 3)
      Loop

      ' Reached when no visible, titled, dialog-framed window above Word matched.
      Return False
    End Function

    ''' <summary>
    ''' Cette fonction permet de savoir si la fenetre contient le titre de la DialogBox Word
    ''' </summary>
    ''' <param name="WordHandle">Handle de la fenêtre Word</param>
    ''' <param name="Hwnd">Handle de la fenetre que l'on recupere pour controlé son parent</param>
    ''' <param name="FindDialogText">Titre de la fenetre Word Dialog Box</param>
    ''' <returns>Boolean : true si c'est la fenêtre Word.</returns>
    ''' <remarks></remarks>
    Private Function IsWordWindow(ByVal WordHandle As IntPtr, ByVal Hwnd As IntPtr, ByVal FindDialogText As String) As Boolean
      ' True when the window or any ancestor has Word as parent or owner, or when the title of the
      ' window or of any ancestor contains FindDialogText. Contains is an ordinal, case-sensitive
      ' search.
      Dim hwndParent As IntPtr


      hwndParent = Hwnd
      ' GetParent also returns the owner of an owned window, so a dialog owned by Word matches
      ' even when it is not a child window.
      hwndParent = GetParent(Hwnd.ToInt32())
      If hwndParent = WordHandle Or GetText(Hwnd).Contains(FindDialogText) Then
        Return True
      Else
        ' A zero parent ends the recursion; its depth is the length of the parent and owner chain.
        If hwndParent.ToInt32() = 0 Then
          Return False
        Else
          Return IsWordWindow(WordHandle, hwndParent, FindDialogText)
        End If
      End If
    End Function

    ''' <summary>
    ''' Retourne True si la boite de dialogue Search a été ouverte
    ''' </summary>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    Public Function hasFindReplaceDialogBoxOpened(ByVal parentHandle As IntPtr) As Boolean
      'Dialog Box
      Dim hwnd As IntPtr
      ' Unlike hasDialogBoxOpened, this needs the whole title to equal the resource value and
      ' skips the visibility and frame checks, so a hidden window with that title also counts.
      Dim sTitle As String = ""

      ' Obtient le handle de la Premiere fenetre
      hwnd = GetWindow(parentHandle, 3)
      ' Boucle sur les autres fenetres
      Do Until hwnd.ToInt32() = 0
        sTitle = GetText(hwnd)
        If sTitle = getResources.GetStringValue("FindDialogBoxName") Then
          Return True
        End If
        hwnd = GetWindow(hwnd, 3)
      Loop

      Return False
    End Function

    ''' <summary>
    ''' Close La Find/Replace Dialog Box opened
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub CloseFindReplaceDialogBox(ByVal parentHandle As IntPtr)
      'Dialog Box
      Dim hwnd As IntPtr
      Dim sTitle As String = ""

      ' Obtient le handle de la Premiere fenetre
      hwnd = GetWindow(parentHandle, 3)
      ' Boucle sur les autres fenetres
      Do Until hwnd.ToInt32() = 0
        sTitle = GetText(hwnd)
        Dim nextHwnd As IntPtr = GetWindow(hwnd, 3)
        If sTitle = getResources.GetStringValue("FindDialogBoxName") Then
          ' &H10 is WM_CLOSE. SendMessage blocks until the dialog's window procedure has handled
          ' it. The loop goes on, so every window with that title gets the message.
          SendMessage(hwnd, &H10, IntPtr.Zero, IntPtr.Zero)
        End If
        hwnd = nextHwnd
      Loop

    End Sub

    ''' <summary>
    ''' Close Smartart Edit Text DialogBOx Windows 
    ''' </summary>
    ''' <param name="parentHandle">HWND of Word app</param>
    ''' <remarks></remarks>
    Public Sub CloseEditTextSmartart(ByVal parentHandle As IntPtr)
      ' Same walk as CloseFindReplaceDialogBox, with the title held under the resource key
      ' EditSmartartTextDialogBoxName.
      CloseWindow(parentHandle, getResources.GetStringValue("EditSmartartTextDialogBoxName"))
    End Sub

    ''' <summary>
    ''' Close windows 
    ''' </summary>
    ''' <param name="parentHandle">HWND of Word app</param>
    ''' <param name="TitleWindow">Window Title</param>
    ''' <remarks></remarks>
    Private Sub CloseWindow(ByVal parentHandle As IntPtr, ByVal TitleWindow As String)
      'Dialog Box
      Dim hwnd As IntPtr
      Dim sTitle As String = ""

      ' Obtient le handle de la Premiere fenetre
      hwnd = GetWindow(parentHandle, 3)
      ' Boucle sur les autres fenetres
      Do Until hwnd.ToInt32() = 0
        sTitle = GetText(hwnd)
        ' Only an exact title match is closed; a window whose title merely contains TitleWindow is
        ' left open.
        Dim nextHwnd As IntPtr = GetWindow(hwnd, 3)
        If sTitle = TitleWindow Then
          SendMessage(hwnd, &H10, IntPtr.Zero, IntPtr.Zero)
        End If
        hwnd = nextHwnd
      Loop

    End Sub

    ''' <summary>
    ''' Set handle of Word app to top windows
    ''' </summary>
    ''' <param name="parentHandle">HWND of Word app</param>
    ''' <remarks></remarks>
    Public Sub setForeGroundHwnd(ByVal parentHandle As IntPtr)
      ' The result is ignored; if Windows refuses the foreground change, the caller gets no
      ' signal.
      SetForegroundWindow(parentHandle)
    End Sub

#End Region

#Region "Private Function"

    ''' <summary>
    ''' Fonction qui renvoie le titre de la fenêtre afin de vérifier si la dialogbox concernée est active ou non.
    ''' </summary>
    ''' <param name="hWnd">Handle que l'on recupere pour lui passer la valeur de DialogBox</param>
    ''' <returns>DialogBox Name</returns>
    ''' <remarks>GetText</remarks>
    Private Function GetText(ByVal hWnd As IntPtr) As String
      Dim Length As Int32

      ' Handles of zero or below give "" without calling the API.
      If hWnd.ToInt32() > 0 Then
        'Récupération de la taille
        Length = GetWindowTextLength(hWnd)
        ' Zero means no text or a failed call; both give "".
        If Length = 0 Then Return ""
        ' Declaration de la variable Text avec la taille récupéré pour avoir utiliser le StringBuilder
        Dim Text As New StringBuilder("", Length + 1)
        ' Récupération du text de la DalogBox
        GetWindowText(hWnd, Text, Text.Capacity)
        ' Return du text de la DalogBox
        Return Text.ToString()
      End If
      Return ""
    End Function
#End Region

#Region "Property"
    ''' <summary>
    ''' Pour utiliser les ressources du composant 
    ''' </summary>
    ''' <value></value>
    ''' <returns>ResourceManager</returns>
    ''' <remarks></remarks>
    Public Shared Property getResources() As ResourceManager
      Get
        ' Shared, so every DialogBox instance reads titles from the same resource manager.
        Return pioResources
      End Get
      Set(ByVal value As ResourceManager)
        pioResources = value
      End Set
    End Property

#End Region

  End Class

End Namespace
