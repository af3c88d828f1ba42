' Runs a Windows CE form that keeps a socket client connected to a server over wireless LAN, shows
' link and socket status, and can hide itself behind a system tray icon. Timer1 drives everything:
' each tick first updates the wireless status through DispWLAN, which sets WLANStep to 1 once the
' link is up, then advances the SocketMain state machine, which waits for that flag before opening
' the client. Once the socket connects, TimerIcon hides the form and adds a tray icon whose tap
' and menu messages come back through eventWnd to eventWnd_MsgProcessed. The tray icon's state
' lives in nid and in the unmanaged buffer structPtr, which CreateNotifyIcon allocates,
' ModifyNotifyICon reuses and DestroyNotifyIcon frees. Scanned passes text on to the connected
' client.
Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports Microsoft.WindowsCE.Forms
Imports BCD.net


Public Class Form1

#Region "TaskTray"
   Private Const WM_MOUSEMOVE As Integer = &H200
   Private Const WM_LBUTTONDOWN As Integer = &H201
   Private Const WM_LBUTTONDBLCLK As Integer = &H203

   Private Const TPM_RIGHTALIGN As Integer = &H8
   Private Const TPM_BOTTOMALIGN As Integer = &H20

   Private Const MF_MENUBREAK As Integer = &H40
   Private Const MF_BYPOSITION As Integer = &H400

   Private Const MIIM_ID As Integer = &H2
   Private Const MIIM_TYPE As Integer = &H10

   Private Const MFT_STRING As Integer = &H0

   Private Const WM_COMMAND As Integer = &H111

   ''' <summary>
   ''' Screen point for the popup menu's bottom-right corner, because TrackPopupMenuEx is called
   ''' with TPM_RIGHTALIGN Or TPM_BOTTOMALIGN.
   ''' </summary>
   Private Const X_RIGHT As Integer = 240
   Private Const Y_BOTTOM As Integer = 294

   ''' <summary>
   ''' Command ids of the two popup menu items; a chosen item comes back as the WParam of WM_COMMAND
   ''' in eventWnd_MsgProcessed.
   ''' </summary>
   Private Const OID_EXIT As Integer = 4001
   Private Const OID_SHOW As Integer = 4002

   ''' <summary>
   ''' Created and filled in Form1_Load and destroyed in Form1_Closing.
   ''' </summary>
   Private hPopupMenu As IntPtr

   Private Declare Function RegisterWindowMessage Lib "coredll" (ByVal lpMessage As String) As Integer
   Private Declare Function DestroyIcon Lib "coredll" (ByVal hIcon As IntPtr) As IntPtr

   ''' <summary>
   ''' Holds only the fields up to hIcon; the tooltip characters are written into the buffer right
   ''' after these fields, and nidsize adds room for 64 characters.
   ''' </summary>
   Public Structure NOTIFYICONDATA
      Public cbSize As Integer
      Public hWnd As IntPtr
      Public uID As Integer
      Public uFlags As Integer
      Public uCallbackMessage As Integer
      Public hIcon As IntPtr
   End Structure
   Private Enum TrayConstants
      NIM_ADD = &H0
      NIM_MODIFY = &H1
      NIM_DELETE = &H2
      NIF_ICON = &H2
      NIF_MESSAGE = &H1
      NIF_TIP = &H4
      ''' <summary>
      ''' NIF_ALL is 1 Or 2 Or 4, so it selects the message, icon and tip flags together. NIM and
      ''' NIF values share this enum, so NIM_DELETE and NIF_ICON are both 2.
      ''' </summary>
      NIF_ALL = &H7
   End Enum

   ''' <summary>
   ''' lpData is a pointer, so callers must pass the marshaled buffer in structPtr, not the nid
   ''' structure itself.
   ''' </summary>
   Private Declare Function Shell_NotifyIcon Lib "coredll" (ByVal dwMessage As TrayConstants, ByVal lpData As IntPtr) As Boolean

   ' ウィンドウをアクティブにする
   Private Declare Function SetForegroundWindow Lib "coredll" (ByVal hWnd As IntPtr) As Boolean
   ' デスクトップウィンドウのハンドルを取得する。
   Private Declare Function GetDesktopWindow Lib "coredll" () As IntPtr
   ' ウィンドウのハンドルを取得する
   Private Declare Function FindWindow Lib "coredll" (ByVal lpClassName As String, ByVal pWindowName As String) As IntPtr
   ' ウィンドウを再描画する
   Private Declare Function InvalidateRect Lib "coredll" (ByVal hWnd As IntPtr, ByVal lpRect As IntPtr, ByVal bErase As Boolean) As Boolean
   Private Declare Function CreatePopupMenu Lib "coredll" () As IntPtr
   Private Declare Function DestroyMenu Lib "coredll" (ByVal hMenu As IntPtr) As Boolean
   Private Declare Function TrackPopupMenuEx Lib "coredll" (ByVal hMenu As IntPtr, ByVal fuFlags As Integer, ByVal x As Integer, ByVal y As Integer, ByVal hWnd As IntPtr, ByVal lptpm As IntPtr) As Boolean
   Private Declare Function InsertMenu Lib "coredll" (ByVal hMenu As Integer, ByVal uPosition As Integer, ByVal uFlags As Integer, ByVal uIDNewItem As IntPtr, ByVal lpNewItem As IntPtr) As Boolean

   Private Shared InstanceValue As Form1
   Public Shared Property Instance() As Form1
      Get
         Return InstanceValue
      End Get
      Set(ByVal Value As Form1)
         InstanceValue = Value
      End Set
   End Property

   Private client As Client
   Private registry As Registry
   Private scann As Scan
   Private wLan As WLAN

   ''' <summary>
   ''' SocketMain moves through these states one per tick; ESS_CONNECT has no Case of its own and is
   ''' handled by the Case Else branch.
   ''' </summary>
   Private Enum ESOKET_STEP
      ESS_WLAN_WAIT = 0
      ESS_WLAN_CONNECT
      ESS_OPEN
      ESS_OPENING
      ESS_CONNECT
      ESS_DISCONNECT
   End Enum

   Private nid As NOTIFYICONDATA = New NOTIFYICONDATA()
   ''' <summary>
   ''' IntPtr.Zero whenever no tray buffer is allocated; ModifyNotifyICon and DestroyNotifyIcon test
   ''' this.
   ''' </summary>
   Private structPtr As IntPtr
   Private nidsize As Integer
   ''' <summary>
   ''' Current tray icon handle. IconArray(0) is shown while connected and IconArray(1) for every
   ''' other listed status.
   ''' </summary>
   Private hIcon As IntPtr
   Private IconArray(1) As Icon

   ''' <summary>
   ''' Registered message id that the tray sends to eventWnd for taps on the icon.
   ''' </summary>
   Private iconMsg As Integer
   Private eventWnd As EventWindow = New EventWindow()


#End Region

   Dim InitialComplete As Boolean = False
   ''' <summary>
   ''' 0 while waiting for the wireless link, 1 once it is up. DispWLAN writes it and SocketMain
   ''' reads it.
   ''' </summary>
   Dim WLANStep As Integer = 0
   Dim SocketStep As ESOKET_STEP = ESOKET_STEP.ESS_WLAN_WAIT
   ''' <summary>
   ''' Selects which of TimerIcon's two ticks runs next.
   ''' </summary>
   Dim TimerIconStep As Integer = 0

   Public Shared Sub Main()
      Application.Run(Form1)
   End Sub

   ''' <summary>
   ''' The Registry object must exist before GetRegistry reads it. Position -1 with MF_BYPOSITION
   ''' appends each item, so the open item sits above the exit item. Each label is copied to an
   ''' unmanaged Unicode string and freed once InsertMenu has used it.
   ''' </summary>
   Private Sub Form1_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
      Me.Text = "KeyEventCl"
      Instance = Me
      registry = New Registry()
      client = New Client()
      scann = New Scan()
      wLan = New WLAN()
      txtIPAddr.AllowPeriod = True
      GetRegistry()
      hPopupMenu = CreatePopupMenu()
      Dim pMenuText As IntPtr
      Dim menuText As String = Me.Text & " を開く"
      pMenuText = Module1.Memory.StringToHLocalUni(menuText)
      InsertMenu(CInt(hPopupMenu), -1, MF_BYPOSITION, CType(OID_SHOW, IntPtr), pMenuText)
      Module1.Memory.FreeHLocal(pMenuText)
      menuText = Me.Text & " の終了"
      pMenuText = Module1.Memory.StringToHLocalUni(menuText)
      InsertMenu(CInt(hPopupMenu), -1, MF_BYPOSITION, CType(OID_EXIT, IntPtr), pMenuText)
      Module1.Memory.FreeHLocal(pMenuText)
      ' Gives eventWnd the message id that carries menu commands, which eventWnd_MsgProcessed then
      ' matches.
      eventWnd.msgIdmenu = WM_COMMAND
      IconArray(0) = My.Resources.Icon1
      IconArray(1) = My.Resources.Icon2
      ' Starts with the not-connected icon, because no socket is open yet.
      hIcon = IconArray(1).Handle
      ' Stays disabled until the form is reopened from the tray with OID_SHOW.
      btnClose.Enabled = False
      btnClear.Visible = False
   End Sub

   ''' <summary>
   ''' Setting the box texts raises TextChanged and SetApplyButton, so Apply is disabled again
   ''' afterwards, since the boxes now match the saved values.
   ''' </summary>
   Private Sub GetRegistry()
      txtIPAddr.Text = registry.IPAddr
      txtPortNo.Text = CStr(registry.PortNo)
      btnApply.Enabled = False
   End Sub

   Private Sub Form1_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Closed
   End Sub

   ''' <summary>
   ''' The tray icon is removed before the menu and the icon handles it uses are destroyed.
   ''' DestroyNotifyIcon frees the buffer only when one is allocated, so closing before any trip to
   ''' the tray still works.
   ''' </summary>
   Private Sub Form1_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
      scann.Free()
      client.Free()
      DestroyNotifyIcon(eventWnd, hIcon)
      DestroyMenu(hPopupMenu)
      wLan.Free()
      For i As Integer = 0 To UBound(IconArray)
         DestroyIcon(IconArray(i).Handle)
      Next
   End Sub

   ''' <summary>
   ''' Hides the form to the tray instead of closing it.
   ''' </summary>
   Private Sub btnClose_Click_1(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnClose.Click
      GoTaskTray(True)
      btnClose.Enabled = False
   End Sub

   Private Sub btnApply_Click_1(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnApply.Click
      Dim msg As String = "変更内容を保存します。"
      msg &= vbCrLf
      msg &= "よろしいですか？"
      Dim caption As String = "確認"
      If MessageBox.Show(msg, caption, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) = DialogResult.Yes Then
         registry.IPAddr = txtIPAddr.Text
         ' The values are saved even if reconnecting is declined.
         registry.PortNo = GetPort()
         msg = "再接続しますか？"
         If MessageBox.Show(msg, caption, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) = DialogResult.Yes Then
            ' Sends SocketMain back to its first state, so later ticks reopen the client once
            ' WLANStep is 1.
            SocketStep = ESOKET_STEP.ESS_WLAN_WAIT
         End If
      End If
   End Sub

   Private Sub txtIPAddr_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtIPAddr.TextChanged
      SetApplyButton()
   End Sub

   Private Sub txtPortNo_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtPortNo.TextChanged
      SetApplyButton()
   End Sub

   Private Sub SetApplyButton()
      btnApply.Enabled = IsChangeRegistry()
   End Sub

   ''' <summary>
   ''' Compares texts, not numbers: a port box holding "0080" counts as changed when the saved port
   ''' is 80.
   ''' </summary>
   Private Function IsChangeRegistry() As Boolean
      Dim changed As Boolean = False
      If txtIPAddr.Text <> registry.IPAddr Then
         changed = True
      End If
      If txtPortNo.Text <> registry.PortNo.ToString() Then
         changed = True
      End If
      Return changed
   End Function

   Public Function GetIPAddr() As String
      Return txtIPAddr.Text
   End Function

   Public Function GetPort() As Integer
      ' This reads the text box, not the saved value, so unsaved edits are returned. Val stops at
      ' the first non-digit, so "80x" gives 80 and an empty box gives 0. A number above the Integer
      ' range gives Integer.MaxValue, which the connect then reports as out of range.
      Return CInt(Math.Min(Val(txtPortNo.Text), Integer.MaxValue))
   End Function

   Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer1.Tick
      ' Stopped while it works because SocketMain can show a modal MessageBox, and the timer must
      ' not tick again until that returns.
      Timer1.Enabled = False
      DispWLAN()
      SocketMain()
      Timer1.Enabled = True
   End Sub

   ''' <summary>
   ''' The labels are rebuilt from their prefixes on every tick, so SSID and signal appear empty
   ''' while WLANStep is 0.
   ''' </summary>
   Private Sub DispWLAN()
      Dim rxText As String
      Dim ssidText As String = "SSID ： "
      rxText = "電波強度 ： "
      Select Case WLANStep
         Case 0
            If wLan.IsConnect() Then
               lblWLAN.Text = "無線LAN ： 接続"
               lblWLAN.ForeColor = SystemColors.ControlText
               WLANStep += 1
            Else
               lblWLAN.Text = "無線LAN ： 接続中"
               lblWLAN.ForeColor = Color.Red
            End If
         Case 1
            If wLan.IsConnect() Then
               ssidText &= wLan.GetSSID()
               ' A failed signal query gives no value, and none is shown.
               Dim signalText As String = wLan.GetSignalValue().ToString()
               If signalText <> "" Then rxText = rxText & signalText & "db"
            Else
               WLANStep = 0
            End If
      End Select
      lblSSID.Text = ssidText
      lblRxLevel.Text = rxText
   End Sub

   ''' <summary>
   ''' A normal run takes one tick per step: WLAN_WAIT, WLAN_CONNECT, OPEN, OPENING, then CONNECT.
   ''' The address and port boxes are disabled from WLAN_WAIT on and enabled again only in
   ''' ESS_DISCONNECT.
   ''' </summary>
   Private Sub SocketMain()
      Dim msg As String = ""
      Dim caption As String = ""
      Select Case SocketStep
         Case ESOKET_STEP.ESS_WLAN_WAIT
            txtIPAddr.Enabled = False
            txtPortNo.Enabled = False
            If WLANStep = 1 Then
               SocketStep = ESOKET_STEP.ESS_WLAN_CONNECT
            End If
         Case ESOKET_STEP.ESS_WLAN_CONNECT
            lblSocket.Text = "ソケット ： 接続中"
            lblSocket.ForeColor = Color.Red
            SocketStep = ESOKET_STEP.ESS_OPEN
         Case ESOKET_STEP.ESS_OPEN
            ' Repaints first so the connecting label shows before client.Open runs.
            Me.Refresh()
            ' A failed Open goes straight to ESS_DISCONNECT, with no reconnect prompt.
            If Not client.Open() Then
               SocketStep = ESOKET_STEP.ESS_DISCONNECT
            Else
               SocketStep = ESOKET_STEP.ESS_OPENING
            End If
         Case ESOKET_STEP.ESS_OPENING
            ' The state stays at OPENING while the client reports CS_Connecting or CS_Auth.
            ' CS_Connect starts the trip to the tray, and any other status leads to the reconnect
            ' prompt.
            If client.Connected <> Client.ConnStatus.CS_Connecting Then
               If client.Connected = Client.ConnStatus.CS_Auth Then
                  lblSocket.Text = "ソケット ： 認証中"
               ElseIf client.Connected = Client.ConnStatus.CS_Connect Then
                  lblSocket.Text = "ソケット ： 接続"
                  lblSocket.ForeColor = SystemColors.ControlText
                  TimerIcon.Interval = 100
                  TimerIcon.Enabled = True
                  SocketStep = ESOKET_STEP.ESS_CONNECT
               Else
                  If client.Connected = Client.ConnStatus.CS_Timeout Then
                     caption = "接続タイムアウト"
                     msg &= "サーバ設定を確認して下さい。"
                     msg &= vbCrLf
                  Else
                     caption = "接続失敗"
                  End If
                  msg &= "再接続しますか？"
                  If MessageBox.Show(msg, caption, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) = DialogResult.Yes Then
                     SocketStep = ESOKET_STEP.ESS_WLAN_WAIT
                  Else
                     SocketStep = ESOKET_STEP.ESS_DISCONNECT
                  End If
               End If
            End If
         Case ESOKET_STEP.ESS_DISCONNECT
            lblSocket.Text = "ソケット ： 未接続"
            txtIPAddr.Enabled = True
            txtPortNo.Enabled = True
         ' Runs in ESS_CONNECT: when the client reports CS_Disconnect, the form comes back from
         ' the tray and asks whether to reconnect.
         Case Else
            If client.Connected = Client.ConnStatus.CS_Disconnect Then
               GoTaskTray(False)
               caption = "切断"
               msg &= "再接続しますか？"
               If MessageBox.Show(msg, caption, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) = DialogResult.Yes Then
                  SocketStep = ESOKET_STEP.ESS_WLAN_WAIT
               Else
                  SocketStep = ESOKET_STEP.ESS_DISCONNECT
               End If
            End If
      End Select
      Dim newIcon As IntPtr
      ' The icon follows the socket status only while the form is hidden. The tray is updated only
      ' when the handle changes, so repeated ticks with the same status make no Shell_NotifyIcon
      ' call.
      If Not Me.Visible Then
         Select Case client.Connected
            Case Client.ConnStatus.CS_Disconnect, Client.ConnStatus.CS_Connecting, Client.ConnStatus.CS_Auth, Client.ConnStatus.CS_Timeout
               newIcon = IconArray(1).Handle
            Case Client.ConnStatus.CS_Connect
               newIcon = IconArray(0).Handle
         End Select
         If hIcon <> newIcon Then
            hIcon = newIcon
            ModifyNotifyICon(eventWnd, hIcon)
         End If
      End If
   End Sub

   ''' <summary>
   ''' Takes two ticks of 100 ms: the first hides the form, the second adds the tray icon and hooks
   ''' the message handler.
   ''' </summary>
   Private Sub TimerIcon_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles TimerIcon.Tick
      Select Case TimerIconStep
         Case 0
            Me.Visible = False
            TimerIconStep += 1
         Case 1
            TimerIcon.Enabled = False
            ' The empty tooltip means no tip characters are copied into the buffer.
            iconMsg = CreateNotifyIcon(eventWnd, hIcon, "")
            eventWnd.msgIdicon = iconMsg
            ' Every trip to the tray comes here: the last trip's handler goes first, or a tap would
            ' show the menu once for each trip.
            RemoveHandler eventWnd.MsgProcessed, AddressOf eventWnd_MsgProcessed
            AddHandler eventWnd.MsgProcessed, AddressOf eventWnd_MsgProcessed
            TimerIconStep = 0
            If Not InitialComplete Then
               InitialComplete = True
            End If
      End Select
   End Sub

   ''' <summary>
   ''' True starts the TimerIcon sequence. False reloads the saved settings, which drops unsaved
   ''' edits, shows the form and removes the tray icon.
   ''' </summary>
   Private Sub GoTaskTray(ByVal icon As Boolean)
      If icon Then
         TimerIcon.Interval = 100
         TimerIcon.Enabled = True
      Else
         GetRegistry()
         Me.Visible = True
         DestroyNotifyIcon(eventWnd, hIcon)
      End If
   End Sub

   ''' <summary>
   ''' Tray callbacks carry the mouse message in LParam, so only a left-button press opens the menu.
   ''' A chosen menu item arrives as WM_COMMAND with its id in WParam.
   ''' </summary>
   Private Sub eventWnd_MsgProcessed(ByRef m As Microsoft.WindowsCE.Forms.Message)
      If m.Msg = iconMsg Then
         Select Case m.LParam
            Case CType(WM_LBUTTONDOWN, IntPtr)
               TrackPopupMenuEx(hPopupMenu, TPM_RIGHTALIGN Or TPM_BOTTOMALIGN, X_RIGHT, Y_BOTTOM, eventWnd.Hwnd, IntPtr.Zero)
         End Select
      ElseIf m.Msg = WM_COMMAND Then
         Select Case m.WParam
            Case CType(OID_SHOW, IntPtr)
               ' Enables btnClose so the user can send the form back to the tray.
               btnClose.Enabled = True
               GoTaskTray(False)
            Case CType(OID_EXIT, IntPtr)
               ' Closing runs Form1_Closing, which removes the tray icon and frees the handles.
               Close()
         End Select
      End If
   End Sub

   Public Shared Function CreateNotifyIcon(ByVal notifyWindow As MessageWindow, ByVal icon As IntPtr, ByVal Tooltip As String) As Integer
      ' With 4-byte fields and 2-byte characters this is 24 + 64 * 2 = 152 bytes, which is also
      ' the cbSize the shell is given.
      My.Forms.Form1.nidsize = Marshal.SizeOf(My.Forms.Form1.nid) + 64 * Marshal.SystemDefaultCharSize
      Dim tipChars() As Char
      ' RegisterWindowMessage returns the same id for the same string, so every trip to the tray
      ' gets the same callback id.
      Dim msgId As Integer = RegisterWindowMessage("NotifyIconMsg")
      My.Forms.Form1.nid.cbSize = My.Forms.Form1.nidsize
      My.Forms.Form1.nid.hIcon = icon
      My.Forms.Form1.nid.hWnd = notifyWindow.Hwnd
      My.Forms.Form1.nid.uCallbackMessage = msgId
      My.Forms.Form1.nid.uID = 1
      ' NIF_ALL sets the callback message, the icon and the tip.
      My.Forms.Form1.nid.uFlags = TrayConstants.NIF_ALL
      My.Forms.Form1.structPtr = Module1.Memory.AllocHLocal(My.Forms.Form1.nidsize)
      Marshal.StructureToPtr(My.Forms.Form1.nid, My.Forms.Form1.structPtr, False)
      tipChars = Tooltip.ToCharArray()
      Dim result As Boolean
      ' The tooltip starts right after the marshaled fields, at structPtr plus the structure size.
      Dim tipPtr As IntPtr = New IntPtr(My.Forms.Form1.structPtr.ToInt32() + Marshal.SizeOf(My.Forms.Form1.nid))
      Marshal.Copy(tipChars, 0, tipPtr, tipChars.Length)
      result = Shell_NotifyIcon(TrayConstants.NIM_ADD, My.Forms.Form1.structPtr)
      If Not result Then
         Dim errCode As Integer = Marshal.GetLastWin32Error()
      End If
      Return msgId
   End Function

   ''' <summary>
   ''' The delete reads the buffer filled by CreateNotifyIcon, which already holds this hWnd and uID
   ''' 1. Clearing structPtr afterwards stops a second call from freeing it again and makes
   ''' ModifyNotifyICon skip its update.
   ''' </summary>
   Public Shared Sub DestroyNotifyIcon(ByVal notifyWindow As MessageWindow, ByVal icon As IntPtr)
      My.Forms.Form1.nid.hWnd = notifyWindow.Hwnd
      My.Forms.Form1.nid.uID = 1
      Dim result As Boolean = Shell_NotifyIcon(TrayConstants.NIM_DELETE, My.Forms.Form1.structPtr)
      If Not result Then
         Dim errCode As Integer = Marshal.GetLastWin32Error()
      End If
      If My.Forms.Form1.structPtr <> IntPtr.Zero Then
         Module1.Memory.FreeHLocal(My.Forms.Form1.structPtr)
         My.Forms.Form1.structPtr = IntPtr.Zero
      End If
   End Sub

   Public Shared Sub ModifyNotifyICon(ByVal notifyWindow As MessageWindow, ByVal icon As IntPtr)
      My.Forms.Form1.nid.hWnd = notifyWindow.Hwnd
      ' Only NIF_ICON is set, so the icon changes and the tooltip bytes after the structure are left
      ' as they are.
      My.Forms.Form1.nid.uFlags = TrayConstants.NIF_ICON
      My.Forms.Form1.nid.hIcon = icon
      My.Forms.Form1.nid.uID = 1
      ' This reuses the buffer allocated in CreateNotifyIcon. Outside CreateNotifyIcon and
      ' DestroyNotifyIcon there is no icon to change, and the icon added later shows hIcon.
      If My.Forms.Form1.structPtr = IntPtr.Zero Then Exit Sub
      Marshal.StructureToPtr(My.Forms.Form1.nid, My.Forms.Form1.structPtr, False)
      Dim result As Boolean = Shell_NotifyIcon(TrayConstants.NIM_MODIFY, My.Forms.Form1.structPtr)
      If Not result Then
         Dim errCode As Integer = Marshal.GetLastWin32Error()
      End If
   End Sub

   ''' <summary>
   ''' Sends the text unchanged through client.Send, whatever state SocketMain is in.
   ''' </summary>
   Public Sub Scanned(ByVal msg As String)
      client.Send(msg)
   End Sub

   ''' <summary>
   ''' The button is hidden in Form1_Load. This deletes the saved settings but leaves the text boxes
   ''' as they are.
   ''' </summary>
   Private Sub btnClear_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnClear.Click
      registry.Delete()
   End Sub
End Class
