Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Text
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' KeyEventCl started as its Sub Main starts it, on a thread of its own. DeviceCommand, the
''' device console's exported function, stands for the terminal.
''' </summary>
Friend Class Program
    ''' <summary>
    ''' Drives the simulated terminal with the text commands the tests use: link SSID dBm, nolink,
    ''' scan, misread, tap and menu n.
    ''' </summary>
    Friend Declare Sub DeviceCommand Lib "coredll" (ByVal line As String)

    ''' <summary>
    ''' Form1.Main runs on this thread, so the program's message loop lives there and every form
    ''' call is marshalled to it.
    ''' </summary>
    Private ReadOnly main As Thread = New Thread(AddressOf Form1.Main)
    Friend ReadOnly Form As Form1

    ''' <summary>Starts it with address and port saved, or with what is saved.</summary>
    Friend Sub New(Optional ByVal address As String = Nothing, Optional ByVal port As Integer = 0)
        ' Each start begins without a wireless link; a test reports one when it needs it.
        DeviceCommand("nolink")
        ' Address Nothing keeps whatever the registry already holds, which the second run in J4
        ' relies on.
        If address IsNot Nothing Then
            Dim saved As New Registry()
            saved.IPAddr = address
            saved.PortNo = port
        End If
        ' Cleared so that the wait below sees the new program's form, not one left over from an
        ' earlier test.
        Form1.Instance = Nothing
        ' Windows Forms needs a single-threaded apartment for its UI thread.
        main.SetApartmentState(ApartmentState.STA)
        main.Start()
        ' The wait also checks the handle, because Invoke on a form without a handle throws.
        WaitFor(Function() Form1.Instance IsNot Nothing AndAlso Form1.Instance.IsHandleCreated)
        Form = Form1.Instance
    End Sub

    Friend Function Ended() As Boolean
        ' True if the program's thread ends within 20 s.
        Return main.Join(20000)
    End Function

    Friend Function OnUi(Of T)(ByVal f As Func(Of T)) As T
        Return CType(Form.Invoke(f), T)
    End Function

    Friend Sub Ui(ByVal action As Action)
        Form.Invoke(action)
    End Sub

    Friend Sub WaitForUi(ByVal condition As Func(Of Boolean))
        ' The condition is run on the UI thread each time, so controls are read from the thread
        ' that owns them.
        WaitFor(Function() OnUi(condition))
    End Sub

    Friend Shared Sub WaitFor(ByVal condition As Func(Of Boolean))
        ' Polls every 50 ms for up to 20 s; on timeout the message lists the captions of all open
        ' forms, showing which box was left waiting.
        Dim limit As DateTime = DateTime.Now.AddSeconds(20)
        Do Until condition()
            If DateTime.Now > limit Then
                Dim open As String = ""
                For Each f As Form In Application.OpenForms
                    open &= " [" & f.Text & "]"
                Next
                Throw New TimeoutException("open forms:" & open)
            End If
            Thread.Sleep(50)
        Loop
    End Sub

    ''' <summary>Answers the open message box under caption and returns its text.</summary>
    Friend Function Answer(ByVal caption As String, ByVal result As DialogResult) As String
        Dim box As Form = Nothing
        WaitFor(Function()
                    box = OpenBox(caption)
                    Return box IsNot Nothing
                End Function)
        ' The box's text is read by reflection from its non-public msgbox_text field.
        Dim text As String = CStr(box.GetType().GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(box))
        ' Setting DialogResult on the box's own thread closes the modal box with that result.
        box.Invoke(New MethodInvoker(Sub() box.DialogResult = result))
        ' Waiting until this box is gone keeps the next Answer under the same caption from finding
        ' it again.
        WaitFor(Function() OpenBox(caption) IsNot box)
        Return text
    End Function

    Friend Function OpenBox(ByVal caption As String) As Form
        ' OpenForms can change while the program's thread opens or closes a box; the enumeration
        ' then throws and Nothing is returned, so callers poll again.
        Try
            For Each f As Form In Application.OpenForms
                ' The main form is skipped, and only visible forms whose caption matches exactly
                ' are returned.
                If f IsNot Form AndAlso f.Visible AndAlso f.Text = caption Then Return f
            Next
        Catch ex As InvalidOperationException
        End Try
        Return Nothing
    End Function

    ''' <summary>Picks item n of the tray icon's menu, as a user tapping it would.</summary>
    Friend Sub PickFromTray(ByVal n As Integer)
        ' The pause lets the tray menu open before an item is picked.
        DeviceCommand("tap")
        Thread.Sleep(500)
        DeviceCommand("menu " & n)
    End Sub

    Friend Sub Close()
        ' Does nothing if the program has already ended.
        If main.IsAlive Then
            ' BeginInvoke keeps this thread free to answer any box that closing shows.
            Form.BeginInvoke(New MethodInvoker(AddressOf Form.Close))
            ' Under Mono, closing the socket can interrupt its pending receive (ERR:10004), which the
            ' program reports under 通信失敗 before it ends.
            WaitFor(Function()
                        Dim box As Form = OpenBox("通信失敗")
                        If box IsNot Nothing Then box.Invoke(New MethodInvoker(Sub() box.DialogResult = DialogResult.OK))
                        Return Not main.IsAlive
                    End Function)
        End If
    End Sub
End Class

''' <summary>The PC-side host: a listener on this machine.</summary>
Friend Class Host
    Implements IDisposable

    ''' <summary>
    ''' Port 0 lets the system pick a free loopback port, which is read back through Port.
    ''' </summary>
    Private ReadOnly listener As TcpListener = New TcpListener(IPAddress.Loopback, 0)
    Private client As Socket

    Friend Sub New()
        listener.Start()
    End Sub

    Friend ReadOnly Property Port As Integer
        Get
            Return CType(listener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    Friend Sub Accept()
        ' Polling Pending keeps AcceptSocket from blocking past WaitFor's 20 s limit.
        Program.WaitFor(Function() listener.Pending())
        client = listener.AcceptSocket()
        ' A Receive with nothing to read fails after 10 s instead of hanging the test.
        client.ReceiveTimeout = 10000
    End Sub

    Friend Sub Send(ByVal text As String)
        client.Send(Encoding.UTF8.GetBytes(text))
    End Sub

    Friend Function Receive() As String
        Dim buffer(1023) As Byte
        ' A single Receive returns whatever one read delivers, up to 1024 bytes, so each call
        ' reads one message, and zero bytes means the program has closed.
        Return Encoding.UTF8.GetString(buffer, 0, client.Receive(buffer))
    End Function

    Friend Function Available() As Integer
        Return client.Available
    End Function

    ''' <summary>
    ''' To the program, closing the accepted socket looks like a lost host.
    ''' </summary>
    Friend Sub Drop()
        client.Close()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' client is set only by Accept.
        If client IsNot Nothing Then client.Close()
        listener.Stop()
    End Sub
End Class
