Imports System.Threading

''' <summary>The jobs of KeyEventCl, each through Form1 as Sub Main starts it.</summary>
Public Class Form1Tests
    ''' <summary>
    ''' The socket label's text when no connection is open or being tried; J4 to J6 wait for it.
    ''' </summary>
    Private Const Unconnected As String = "ソケット ： 未接続"

    ''' <summary>Answers the host's query; the program then hides to the tray.</summary>
    Private Shared Sub Handshake(ByVal app As Program, ByVal host As Host)
        ' The authenticating label is awaited only after the host has accepted the program's
        ' connection.
        host.Accept()
        app.WaitForUi(Function() app.Form.lblSocket.Text = "ソケット ： 認証中")
        ' GetType is sent with no line ending; the program must answer with its type string before
        ' it reports connected and hides.
        host.Send("GetType")
        Assert.Equal("PM250", host.Receive())
        app.WaitForUi(Function() app.Form.lblSocket.Text = "ソケット ： 接続" AndAlso Not app.Form.Visible)
        ' The tray icon follows the hiding 100 ms later.
        Thread.Sleep(1000)
    End Sub

    ''' <summary>
    ''' Saves loopback and this host's port, reports a wireless link, then waits for the connecting
    ''' label before the handshake.
    ''' </summary>
    Private Shared Function Connect(ByVal host As Host) As Program
        Dim app As New Program("127.0.0.1", host.Port)
        Program.DeviceCommand("link TestAP -52")
        app.WaitForUi(Function() app.Form.lblSocket.Text = "ソケット ： 接続中")
        Handshake(app, host)
        Return app
    End Function

    ''' <summary>Enters address and port, and answers Yes to saving and to reconnecting.</summary>
    Private Shared Sub Apply(ByVal app As Program, ByVal address As String, ByVal port As String)
        app.Ui(Sub()
                   app.Form.txtIPAddr.Text = address
                   app.Form.txtPortNo.Text = port
               End Sub)
        ' BeginInvoke rather than Invoke: the click opens a modal confirmation that would block a
        ' UI call until answered, so this thread must stay free to answer it.
        app.Form.BeginInvoke(New MethodInvoker(AddressOf app.Form.btnApply.PerformClick))
        ' The first confirmation box is the save question; its text is not checked.
        app.Answer("確認", DialogResult.Yes)
        Assert.Equal("再接続しますか？", app.Answer("確認", DialogResult.Yes))
        app.WaitForUi(Function() app.Form.lblSocket.Text = "ソケット ： 接続中")
    End Sub

    <Fact>
    Public Sub J1_WirelessStatusFollowsTheLink()
        ' An empty address and port 0 are saved, so no host takes part and only the wireless
        ' status is watched.
        Dim app As New Program("", 0)
        Try
            ' With no link, the wireless label shows its connecting text in red.
            app.WaitForUi(Function() app.Form.lblWLAN.Text = "無線LAN ： 接続中" AndAlso app.Form.lblWLAN.ForeColor = Color.Red)
            Program.DeviceCommand("link TestAP -52")
            ' The signal strength given with the link command is shown as is, so -52 appears as
            ' -52db.
            app.WaitForUi(Function() app.Form.lblRxLevel.Text = "電波強度 ： -52db")
            Assert.Equal("無線LAN ： 接続", app.OnUi(Function() app.Form.lblWLAN.Text))
            Assert.Equal("SSID ： TestAP", app.OnUi(Function() app.Form.lblSSID.Text))
            Program.DeviceCommand("link TestAP -70")
            app.WaitForUi(Function() app.Form.lblRxLevel.Text = "電波強度 ： -70db")
            ' Losing the link returns the wireless label to its connecting text.
            Program.DeviceCommand("nolink")
            app.WaitForUi(Function() app.Form.lblWLAN.Text = "無線LAN ： 接続中")
        Finally
            ' Closing in Finally ends the program even when a wait times out, so the next test
            ' starts a new one.
            app.Close()
        End Try
    End Sub

    <Fact>
    Public Sub J2_ConnectsAnswersTheHostAndHidesToTheTray()
        Using host As New Host()
            ' Connect's handshake is the whole check; Close ends the program before the host is
            ' disposed.
            Connect(host).Close()
        End Using
    End Sub

    <Fact>
    Public Sub J3_ScannedCodesReachTheHostAndMisreadsDoNot()
        Using host As New Host()
            Dim app As Program = Connect(host)
            ' Each scan reaches the host as the bare code text.
            Program.DeviceCommand("scan 4901234567894")
            Assert.Equal("4901234567894", host.Receive())
            ' A misread sends nothing; the pause gives anything it sent time to arrive, so the
            ' next Receive would catch it instead of the second scan.
            Program.DeviceCommand("misread")
            Thread.Sleep(500)
            ' The trailing 8 is not part of what the host receives; only 12345670 arrives.
            Program.DeviceCommand("scan 12345670 8")
            Assert.Equal("12345670", host.Receive())
            app.Close()
        End Using
    End Sub

    <Fact>
    Public Sub J4_ChangedSettingsAreSavedAndUsed()
        Using host As New Host()
            Dim app As New Program("", 0)
            Program.DeviceCommand("link TestAP -52")
            ' With an empty saved address, the socket stays unconnected and the address and port
            ' boxes stay editable.
            app.WaitForUi(Function() app.Form.lblSocket.Text = Unconnected AndAlso app.Form.txtIPAddr.Enabled)
            Assert.True(app.OnUi(Function() app.Form.txtIPAddr.AllowPeriod AndAlso Not app.Form.txtPortNo.AllowPeriod))
            Assert.False(app.OnUi(Function() app.Form.btnApply.Enabled))
            ' Apply is enabled for port 80 and disabled again for 0.
            app.Ui(Sub() app.Form.txtPortNo.Text = "80")
            Assert.True(app.OnUi(Function() app.Form.btnApply.Enabled))
            app.Ui(Sub() app.Form.txtPortNo.Text = "0")
            Assert.False(app.OnUi(Function() app.Form.btnApply.Enabled))
            Apply(app, "127.0.0.1", host.Port.ToString())
            Handshake(app, host)
            ' After Apply and the handshake, the registry holds the new address and the host's
            ' port as a number.
            Dim saved As New Registry()
            Assert.Equal("127.0.0.1", saved.IPAddr)
            Assert.Equal(host.Port, saved.PortNo)
            app.Close()

            ' Program() with no arguments leaves the registry as is, so this second run shows what
            ' the first one saved.
            app = New Program()
            Assert.Equal("127.0.0.1", app.OnUi(Function() app.Form.txtIPAddr.Text))
            Assert.Equal(host.Port.ToString(), app.OnUi(Function() app.Form.txtPortNo.Text))
            app.Close()
        End Using
    End Sub

    <Fact>
    Public Sub J5_FailuresAreShownAndLeaveTheSettingsEditable()
        ' The listener is stopped at once, so connecting to its port is refused; 10061 is the
        ' Winsock code for a refused connection.
        Dim port As Integer
        Using nobody As New Host()
            port = nobody.Port
        End Using
        Dim app As New Program("127.0.0.1", port)
        Program.DeviceCommand("link TestAP -52")
        ' The failure box is followed by a reconnect question; answering No leaves the program
        ' unconnected with both boxes editable.
        Assert.Contains("ERR:10061", app.Answer("接続失敗", DialogResult.OK))
        Assert.Equal("再接続しますか？", app.Answer("接続失敗", DialogResult.No))
        app.WaitForUi(Function() app.Form.lblSocket.Text = Unconnected AndAlso app.Form.txtIPAddr.Enabled AndAlso app.Form.txtPortNo.Enabled)

        ' 65536 is one past the largest TCP port, so a range error box appears.
        Apply(app, "127.0.0.1", "65536")
        Assert.Equal("ポートが範囲外です", app.Answer("Exception", DialogResult.OK))
        app.WaitForUi(Function() app.Form.lblSocket.Text = Unconnected)

        ' The socket that the last try left is released first.
        Apply(app, "1.2.3.4.5", "80")
        ' The Attention box comes first; its text is not checked, and only then is the five-part
        ' address rejected.
        app.Answer("Attention", DialogResult.OK)
        Assert.Equal("アドレスが無効です", app.Answer("Exception", DialogResult.OK))
        app.WaitForUi(Function() app.Form.lblSocket.Text = Unconnected)

        ' With an empty address nothing is tried, so neither a failure box nor an Attention box
        ' opens within the 1.5 s pause.
        Apply(app, "", "80")
        app.WaitForUi(Function() app.Form.lblSocket.Text = Unconnected)
        Thread.Sleep(1500)
        Assert.Null(app.OpenBox("接続失敗"))
        Assert.Null(app.OpenBox("Attention"))
        ' BeginInvoke, because closing shows an Exception box that this thread has to answer.
        app.Form.BeginInvoke(New MethodInvoker(AddressOf app.Form.Close))
        ' The socket that was never connected cannot be shut down.
        Assert.StartsWith("DisconnectProc Error:", app.Answer("Exception", DialogResult.OK))
        ' Ended waits up to 20 s for the program's thread to finish once the box is answered.
        Assert.True(app.Ended())
    End Sub

    <Fact>
    Public Sub J6_LostHostBringsTheWindowBackAndAsks()
        Using host As New Host()
            Dim app As Program = Connect(host)
            ' Closing the host's side makes the program show its window again and ask about
            ' reconnecting; No leaves it unconnected.
            host.Drop()
            Assert.Equal("再接続しますか？", app.Answer("切断", DialogResult.No))
            Assert.True(app.OnUi(Function() app.Form.Visible))
            app.WaitForUi(Function() app.Form.lblSocket.Text = Unconnected)
            app.Close()
        End Using
    End Sub

    <Fact>
    Public Sub J7_TrayMenuOpensTheWindowAndCloseHidesIt()
        Using host As New Host()
            Dim app As Program = Connect(host)
            ' Tray item 1 shows the window and enables Close; clicking Close hides the window and
            ' disables the button while the program keeps running.
            app.PickFromTray(1)
            app.WaitForUi(Function() app.Form.Visible AndAlso app.Form.btnClose.Enabled)
            app.Ui(AddressOf app.Form.btnClose.PerformClick)
            app.WaitForUi(Function() Not app.Form.Visible AndAlso Not app.Form.btnClose.Enabled)
            app.Close()
        End Using
    End Sub

    <Fact>
    Public Sub J8_TrayMenuExitEndsTheProgram()
        Using host As New Host()
            Dim app As Program = Connect(host)
            ' Tray item 2 ends the program; the host then reads an empty string, since Receive
            ' returns zero bytes once the peer has closed.
            app.PickFromTray(2)
            Assert.True(app.Ended())
            Assert.Equal("", host.Receive())
        End Using
    End Sub
End Class
