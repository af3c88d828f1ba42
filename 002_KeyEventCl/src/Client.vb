' Keeps one TCP client connection to the address and port read from Form1.Instance. It uses the
' socket's Begin/End calls, but Open and Send wait on shared ManualResetEvents, so each blocks
' until its callback starts. Open runs ConnectProc; its ConnectCallback sets CS_Auth and starts a
' receive loop in which each ReceiveCallback re-arms the next receive into the one buffer. While
' in CS_Auth, a received chunk equal to GetType is answered with PM250 and moves the status to
' CS_Connect. Failures show a message box, reset Connected and drop ClientSocket, and Free shuts
' the socket down, which ends the receive loop.
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports System.Text

Public Class Client
    ''' <summary>
    ''' Values stored in Connected. Open moves it to Connecting, a completed connect to Auth, the
    ''' handshake to Connect, and failures to Timeout or Disconnect.
    ''' </summary>
    Public Enum ConnStatus As Integer
        CS_Disconnect = &H0
        CS_Connecting = &H1
        CS_Auth = &H2
        CS_Connect = &H3
        CS_Timeout = &H4
    End Enum

    ''' <summary>
    ''' The current socket, where Nothing means none is held. ConnectProc asks before replacing one
    ''' that is still set, and callbacks compare their own socket against it so they clear only the
    ''' current one.
    ''' </summary>
    Private ClientSocket As Socket = Nothing
    ''' <summary>
    ''' Public status read by callers; it is written from callback threads without locking.
    ''' </summary>
    Public Connected As ConnStatus = ConnStatus.CS_Disconnect

    Private Const BuffSize As Integer = 1024
    ''' <summary>
    ''' Receive buffer of BuffSize bytes reused by every receive. Only one receive is outstanding at
    ''' a time, because each ReceiveCallback decodes it before issuing the next, so one chunk is at
    ''' most 1024 bytes.
    ''' </summary>
    Private Buff(BuffSize - 1) As Byte

    ''' <summary>
    ''' Shared, so every Client instance waits on the same events. Each is Reset before its Begin
    ''' call and Set at the start of its callback, so the waiting thread resumes once the callback
    ''' runs, before the End call has reported success or failure.
    ''' </summary>
    Private Shared connectDone As New ManualResetEvent(False)
    Private Shared sendDone As New ManualResetEvent(False)
    Private Shared receiveDone As New ManualResetEvent(False)

    '==========================================================================================
    ' クラス化時
    '==========================================================================================
    Public Sub New()
        Initial()
    End Sub
    Private Sub Initial()
        SetConnect(ConnStatus.CS_Disconnect)
    End Sub

    ''' <summary>
    ''' Returns True only when the connect was started without an exception. The outcome arrives
    ''' later in Connected: CS_Auth on success, or CS_Timeout or CS_Disconnect on failure.
    ''' </summary>
    Public Function Open() As Boolean
        Return ConnectProc()
    End Function
    ''' <summary>
    ''' Sends the text as UTF-8 and returns False when no socket is held or BeginSend throws.
    ''' </summary>
    Public Function Send(ByVal msg As String) As Boolean
        Return SendProc(msg)
    End Function
    ''' <summary>
    ''' Shuts down and closes the socket but leaves ClientSocket and Connected as they are; the
    ''' pending receive then fails and ReceiveCallback clears them.
    ''' </summary>
    Public Sub Free()
        DisconnectProc()

    End Sub

    '------------------------------------------------------------------------------------------
    ' アドレス取得
    '------------------------------------------------------------------------------------------
    Private Function GetServerAddr(ByVal IPAddrString As String) As IPAddress
        Dim serverAddr As IPAddress = Nothing
        Dim hostinfo As IPHostEntry

        Try
            ' Accepts a literal IP string or a host name; a failed lookup shows a message and
            ' returns Nothing, which ConnectProc treats as a silent failure.
            hostinfo = Dns.GetHostEntry(IPAddrString)
        Catch ex As Exception
            Dim msg As String = "アドレスが無効です"
            MessageBox.Show(msg, "Exception", MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
            GoTo RET
        End Try
        ' The socket is IPv4, so the first IPv4 address the lookup returns is used, or the first
        ' address if it returns none.
        serverAddr = If(Array.Find(hostinfo.AddressList, Function(a) a.AddressFamily = AddressFamily.InterNetwork), hostinfo.AddressList(0))

RET:
        Return serverAddr
    End Function

    '------------------------------------------------------------------------------------------
    ' サーバー接続
    '------------------------------------------------------------------------------------------
    Private Function ConnectProc() As Boolean
        Dim retProc As Boolean
        Try
            retProc = False
            Dim IPAddr As String = Form1.Instance.GetIPAddr
            ' ＩＰアドレス
            If IPAddr.Length <= 0 Then
                ' An empty address returns False without any message.
                GoTo RET
            End If
            Dim msg As String = ""

            ' A socket left from an earlier Open is closed only if the user confirms; Cancel
            ' returns False and keeps it.
            If ClientSocket IsNot Nothing Then
                msg = "残留Socketを解放します。よろしいですか"
                If MessageBox.Show(msg, "Attention", MessageBoxButtons.OKCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) = Windows.Forms.DialogResult.Cancel Then
                    GoTo RET
                Else
                    Form1.Instance.Refresh()
                    ClientSocket.Close()
                    ClientSocket = Nothing
                End If
            End If
            ' The status is set before the address and port are checked. If either check fails, it
            ' stays CS_Connecting and the new socket stays in ClientSocket, so the next Open asks
            ' to release it.
            SetConnect(ConnStatus.CS_Connecting)

            If ClientSocket Is Nothing Then
                Try
                    ClientSocket = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp) 'ソケットの作成
                Catch ex As Sockets.SocketException
                    msg = "SocketCreate Error:" & ex.ErrorCode
                    MessageBox.Show(msg, "Exception", MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
                    GoTo RET
                End Try
                ' Non-blocking mode; the class never calls the synchronous Connect, Send or
                ' Receive on this socket, only the Begin/End pairs.
                ClientSocket.Blocking = False
            End If

            Dim serverAddr As IPAddress = GetServerAddr(IPAddr)
            ' サーバーアドレス
            If serverAddr Is Nothing Then
                GoTo RET
            End If

            Dim serverEndPoint As IPEndPoint
            Try
                ' IPEndPoint throws ArgumentOutOfRangeException for a port outside 0 to 65535.
                serverEndPoint = New IPEndPoint(serverAddr, Form1.Instance.GetPort)
                ' ポート
            Catch ex As ArgumentOutOfRangeException
                msg = "ポートが範囲外です"
                MessageBox.Show(msg, "Exception", MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
                GoTo RET
            End Try

            Try
                connectDone.Reset()
                ClientSocket.BeginConnect(serverEndPoint, New AsyncCallback(AddressOf ConnectCallback), ClientSocket)
                ' Blocks the caller until ConnectCallback sets the event at its start.
                connectDone.WaitOne()
            Catch ex As ObjectDisposedException
                msg = "ERR:ObjectDisposed"
                MessageBox.Show(msg, "Exception", MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
                SetConnect(ConnStatus.CS_Disconnect)
                ClientSocket = Nothing
                GoTo RET
            Catch ex As Sockets.SocketException
                msg = "ERR:" & ex.ErrorCode.ToString
                MessageBox.Show(msg, "Exception", MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
                SetConnect(ConnStatus.CS_Disconnect)
                ClientSocket.Close()
                ClientSocket = Nothing
                GoTo RET
            Catch ex As InvalidOperationException
                msg = "ERR:InvalidOperation"
                MessageBox.Show(msg, "Exception", MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
                SetConnect(ConnStatus.CS_Disconnect)
                ClientSocket.Close()
                ClientSocket = Nothing
                GoTo RET
            End Try

            ' Reached only after BeginConnect returned and the callback started; every GoTo RET
            ' above skips it and leaves False.
            retProc = True
RET:
        Catch ex As Exception
            ' Any other exception, including one from Form1.Instance, shows its message and
            ' returns False.
            Dim msg As String = ""
            msg = "ConnectProc Error:" & ex.Message
            MessageBox.Show(msg, "Exception", MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
        End Try

        Return retProc
    End Function

    Private Sub DisconnectProc()
        Try
            If ClientSocket IsNot Nothing Then
                Try
                    ' Shutdown on a closed socket throws ObjectDisposedException, which ends the
                    ' call silently, so calling Free twice shows nothing.
                    ClientSocket.Shutdown(SocketShutdown.Both)
                Catch ex As ObjectDisposedException
                    Exit Sub
                End Try
                ClientSocket.Close()
            End If
        Catch ex As Exception
            Dim msg As String = ""
            msg = "DisconnectProc Error:" & ex.Message
            MessageBox.Show(msg, "Exception", MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
        End Try
    End Sub

    '------------------------------------------------------------------------------------------
    ' サーバー接続コールバック
    '------------------------------------------------------------------------------------------
    Private Sub ConnectCallback(ByVal ar As IAsyncResult)
        ' The socket passed to BeginConnect, which may no longer be ClientSocket if another Open
        ' replaced it.
        Dim socket1 As Socket = CType(ar.AsyncState, Socket)
        Dim msg As String = ""
        Try
            ' Releases ConnectProc before EndConnect runs, so the outcome below is reported only
            ' through Connected and message boxes.
            connectDone.Set()
            socket1.EndConnect(ar)
        Catch ex As Sockets.SocketException
            ' A timeout sets CS_Timeout without a message; other socket errors are shown through
            ' SockErrorConvert and set CS_Disconnect.
            If ex.ErrorCode = Sockets.SocketError.TimedOut Then
                SetConnect(ConnStatus.CS_Timeout)
                ClientSocket.Close()
                ClientSocket = Nothing
                Exit Sub
            End If
            msg = SockErrorConvert(ex.ErrorCode)
            MessageBox.Show(msg, "接続失敗", MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
            SetConnect(ConnStatus.CS_Disconnect)
            ClientSocket.Close()
            ClientSocket = Nothing
            Exit Sub
        Catch ex As ObjectDisposedException
            msg = "ERR:ObjectDisposed(1)"
            MessageBox.Show(msg, "接続失敗", MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
            SetConnect(ConnStatus.CS_Disconnect)
            ClientSocket = Nothing
            Exit Sub
        Catch ex As Exception
            msg = "ConnectCallback(1) Error:" & ex.Message
            MessageBox.Show(msg, "Exception", MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
            Exit Sub
        End Try

        ' The connect succeeded; CS_Auth lets ReceiveCallback answer the server's first GetType.
        SetConnect(ConnStatus.CS_Auth)
        Try
            receiveDone.Reset()
            socket1.BeginReceive(Buff, 0, BuffSize, SocketFlags.None, AddressOf ReceiveCallback, socket1)
            ' Holds this callback thread until ReceiveCallback starts; later receives are issued
            ' from ReceiveCallback itself.
            receiveDone.WaitOne()
        Catch ex As ObjectDisposedException
            msg = "ERR:ObjectDisposed(2)"
            MessageBox.Show(msg, "Exception", MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
            SetConnect(ConnStatus.CS_Disconnect)
            ClientSocket = Nothing
        Catch ex As Exception
            msg = "ConnectCallback(2) Error:" & ex.Message
            MessageBox.Show(msg, "Exception", MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
            Exit Sub
        End Try
    End Sub
    '------------------------------------------------------------------------------------------
    ' 受信コールバック
    '------------------------------------------------------------------------------------------
    Private Sub ReceiveCallback(ByVal ar As IAsyncResult)
        Dim socket1 As Socket = CType(ar.AsyncState, Socket)
        Dim BytesRead As Integer

        Try
            receiveDone.Set()
            ' EndReceive returns the byte count, where zero means the server closed its side.
            BytesRead = socket1.EndReceive(ar)
        Catch ex As ObjectDisposedException
            ' The status and the field are cleared only if the failed socket is still the current
            ' one and is no longer connected, so a socket from a later Open is kept.
            If socket1.Equals(ClientSocket) = True AndAlso socket1.Connected = False Then
                SetConnect(ConnStatus.CS_Disconnect)
                ' 受信中に切断された場合自身が送られてくるケースあり。
                ClientSocket = Nothing
            End If

            Exit Sub
        Catch ex As Sockets.SocketException
            Dim msg As String = ""
            msg = SockErrorConvert(ex.ErrorCode)
            MessageBox.Show(msg, "通信失敗", MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
            ' A reset leaves the socket not connected, and it is closed all the same. As above, a
            ' socket from a later Open is kept.
            socket1.Close()
            If socket1.Equals(ClientSocket) = True Then
                SetConnect(ConnStatus.CS_Disconnect)
                ClientSocket = Nothing
            End If
            Exit Sub
        End Try

        ' On zero bytes the peer has closed, so the status drops to CS_Disconnect and the socket
        ' is closed and released without re-arming the receive.
        If BytesRead < 1 Then
            SetConnect(ConnStatus.CS_Disconnect)
            If ClientSocket.Connected = True Then
                ClientSocket.Close()
            End If
            ClientSocket = Nothing

            Exit Sub
        End If
        Dim RcvedMsg As String = ""
        ' RcvedMsg starts empty on each call, so text is never joined across receives; each chunk
        ' is judged on its own.
        RcvedMsg = RcvedMsg + Encoding.UTF8.GetString(Buff, 0, BytesRead)

        ' PCL接続 ＆ GetType受信 →　接続 ＆ "PM250"送信
        If Connected = ConnStatus.CS_Auth Then
            ' Requires an exact, case-sensitive match of the whole chunk: GETTYPE, or GetType
            ' followed by a newline, leaves the status at CS_Auth and nothing is sent. After
            ' CS_Connect, received text is decoded but not used here.
            If String.Compare(RcvedMsg, "GetType") = 0 Then
                SendProc("PM250")
                ' Set directly rather than through SetConnect, and whatever SendProc returned.
                Connected = ConnStatus.CS_Connect
            End If
        End If

        SyncLock Me
            ' Re-arms the loop into the same Buff; the next callback overwrites the chunk just
            ' decoded.
            socket1.BeginReceive(Buff, 0, BuffSize, SocketFlags.None, AddressOf ReceiveCallback, socket1)
        End SyncLock
    End Sub
    '------------------------------------------------------------------------------------------
    ' サーバー送信処理
    '------------------------------------------------------------------------------------------
    Private Function SendProc(ByVal SendMsg As String) As Boolean
        Dim isSent As Boolean = False
        ' With no socket held, nothing is sent and False is returned.
        If ClientSocket IsNot Nothing Then
            Dim byteSendData As Byte()
            byteSendData = Encoding.UTF8.GetBytes(SendMsg)

            Try
                Client.sendDone.Reset()
                ClientSocket.BeginSend(byteSendData, 0, byteSendData.Length, SocketFlags.None, New AsyncCallback(AddressOf SendCallback), ClientSocket)
                ' Waits only until SendCallback starts, so a send error that EndSend reports there
                ' does not change this result.
                Client.sendDone.WaitOne()
            Catch ex As ObjectDisposedException
                ' The socket was closed; the field is kept only if the socket still reports
                ' connected.
                SetConnect(ConnStatus.CS_Disconnect)
                If ClientSocket.Connected = False Then
                    ClientSocket = Nothing
                End If
                Exit Function
            Catch ex As Sockets.SocketException
                Dim msg As String = ""
                msg = SockErrorConvert(ex.ErrorCode)
                MessageBox.Show(msg, "送信失敗", MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
                Exit Function
            End Try
            isSent = True
        End If

        Return isSent
    End Function

    '------------------------------------------------------------------------------------------
    ' サーバー送信コールバック
    '------------------------------------------------------------------------------------------
    Private Sub SendCallback(ByVal ar As IAsyncResult)
        Dim socket1 As Socket = CType(ar.AsyncState, Socket)
        Try
            ' Releases SendProc first, so errors below are shown from the callback thread after
            ' SendProc may already have returned True.
            Client.sendDone.Set()
            socket1.EndSend(ar)
        Catch ex As ObjectDisposedException
            SetConnect(ConnStatus.CS_Disconnect)
            If ClientSocket.Connected = False Then
                ClientSocket = Nothing
            End If
            Exit Sub
        Catch ex As Sockets.SocketException
            Dim msg As String = ""
            msg = SockErrorConvert(ex.ErrorCode)
            MessageBox.Show(msg, "送信失敗", MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
            Exit Sub
        End Try
    End Sub

    '------------------------------------------------------------------------------------------
    ' 接続ステータス設定
    '------------------------------------------------------------------------------------------
    Private Sub SetConnect(ByVal conn As ConnStatus)
        ' Most status changes go through here; ReceiveCallback also writes Connected directly on
        ' the handshake.
        Connected = conn
    End Sub

    '------------------------------------------------------------------------------------------
    ' エラーメッセージ
    '------------------------------------------------------------------------------------------
    Private Function SockErrorConvert(ByVal ErrCode As Integer) As String
        ' Builds ERR: plus the code, a line break, then a Japanese description of the Winsock
        ' error code. For 10061 the result is ERR:10061, CrLf, then the refusal text, while a code
        ' not listed, such as 10059, gives only ERR:10059 and the line break.
        Dim msgRet As String = ""
        msgRet = "ERR:" & ErrCode.ToString
        msgRet += vbCrLf

        Select Case ErrCode
            Case 10004 : msgRet += "関数呼び出しに割り込みがありました。"
            Case 10013 : msgRet += "アクセスは拒否されました。"
            Case 10014 : msgRet += "アドレスが正しくありません。"
            Case 10022 : msgRet += "無効な引数です。"
            Case 10024 : msgRet += "開いているファイルが多すぎます。"
            Case 10035 : msgRet += "リソースが一時的に利用できなくなっています。"
            Case 10036 : msgRet += "操作は現在実行中です。"
            Case 10037 : msgRet += "操作は既に実行中です。"
            Case 10038 : msgRet += "非ソケットに対してソケット操作を試みました。"
            Case 10039 : msgRet += "送信先のアドレスが必要です。"
            Case 10040 : msgRet += "メッセージが長すぎます。"
            Case 10041 : msgRet += "プロトコルの種類がソケットに対して正しくありません。"
            Case 10042 : msgRet += "プロトコルのオプションが正しくありません。"
            Case 10043 : msgRet += "プロトコルがサポートされていません。"
            Case 10044 : msgRet += "サポートされていないソケットの種類です。"
            Case 10045 : msgRet += "操作がソケット上でサポートされていません。"
            Case 10046 : msgRet += "プロトコル ファミリがサポートされていません。"
            Case 10047 : msgRet += "プロトコル ファミリはアドレス ファミリをサポートしていません。"
            Case 10048 : msgRet += "アドレスは既に使用中です。"
            Case 10049 : msgRet += "要求されたアドレスを割り当てられません。"
            Case 10050 : msgRet += "ネットワークがダウンしています。"
            Case 10051 : msgRet += "ICMP ネットワークに到達できません。"
            Case 10052 : msgRet += "ネットワークがリセットされたため切断されました。"
            Case 10053 : msgRet += "ソフトウェアによって接続が中止されました。"
            Case 10054 : msgRet += "ピアによって接続がリセットされました。"
            Case 10055 : msgRet += "バッファ領域がサポートされていません。"
            Case 10056 : msgRet += "ソケットは既に接続されています。"
            Case 10057 : msgRet += "ソケットが接続されていません。"
            Case 10058 : msgRet += "ソケットのシャットダウン後に送信できません。"
            Case 10060 : msgRet += "接続がタイムアウトになりました。"
            Case 10061 : msgRet += "接続が拒否されました。"
            Case 10064 : msgRet += "ホストがダウンしています。"
            Case 10065 : msgRet += "ホストに到達するためのルートがありません。"
            Case 10067 : msgRet += "プロセスが多すぎます。"
            Case 10091 : msgRet += "ネットワーク サブシステムが利用できません。"
            Case 10092 : msgRet += "このバージョンの Winsock.dll はサポートされていません。"
            Case 10093 : msgRet += "WSAStartup の実行に成功していません。"
            Case 10101 : msgRet += "正常なシャットダウン処理が進行中です。 "
            Case 10109 : msgRet += "この種類のクラスが見つかりません。"
            Case 11001 : msgRet += "ホストが見つかりません。そのようなホストはありません。"
            Case 11002 : msgRet += "ホストが見つかりません。権限を持つサーバーからの応答がありません。"
            Case 11003 : msgRet += "回復不可能なエラーが発生しました。"
            Case 11004 : msgRet += "要求された名前は有効ですが、要求された種類のデータ レコードがありません。"
            Case Else
        End Select

        Return msgRet
    End Function
End Class
