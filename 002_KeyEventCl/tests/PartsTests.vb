Imports System.Threading

Public Class NumTextBoxTests
    ''' <summary>
    ''' Subclass that reaches the protected OnKeyPress; a key passes when the handler leaves
    ''' e.Handled False.
    ''' </summary>
    Private Class KeyProbe
        Inherits NumTextBox

        Friend Function Passes(ByVal key As Char) As Boolean
            Dim e As New KeyPressEventArgs(key)
            OnKeyPress(e)
            Return Not e.Handled
        End Function
    End Class

    <Fact>
    Public Sub LetsThroughDigitsBackspaceAndAllowedPeriodOrSpace()
        ' By default only digits and backspace (char 8) pass; period and space each need their own
        ' flag, and a minus stays blocked even with both flags set.
        Dim box As New KeyProbe()
        Assert.True(box.Passes("7"c))
        Assert.True(box.Passes(ChrW(8)))
        Assert.False(box.Passes("a"c))
        Assert.False(box.Passes("."c))
        Assert.False(box.Passes(" "c))
        box.AllowPeriod = True
        box.AllowSpace = True
        Assert.True(box.Passes("."c))
        Assert.True(box.Passes(" "c))
        Assert.False(box.Passes("-"c))
    End Sub
End Class

Public Class RegistryTests
    <Fact>
    Public Sub StartsEmptyAndReadsBackWhatWasSaved()
        ' Deleting and re-creating Registry makes the test start with nothing saved, which reads
        ' as an empty address and port 0.
        Dim saved As New Registry()
        saved.Delete()
        saved = New Registry()
        Assert.Equal("", saved.IPAddr)
        Assert.Equal(0, saved.PortNo)
        ' Each property is written at once, since a separate instance created afterwards reads it
        ' back with no save call.
        saved.IPAddr = "127.0.0.2"
        saved.PortNo = 6001
        Dim read As New Registry()
        Assert.Equal("127.0.0.2", read.IPAddr)
        Assert.Equal(6001, read.PortNo)
        ' The port is stored as a number under PORTNO in the current user's hive.
        Using key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\ELREVAN\KeyEvent")
            Assert.Equal(6001, key.GetValue("PORTNO"))
        End Using
    End Sub
End Class

Public Class WLANTests
    <Fact>
    Public Sub FindsTheWirelessAdapterAndReadsItsLink()
        ' The link is set before WLAN is created, so the adapter search and the link queries see a
        ' network.
        Program.DeviceCommand("link Lab -61")
        Dim wLan As New WLAN()
        Try
            Assert.True(wLan.IsConnect())
            Assert.Equal("Lab", wLan.GetSSID())
            Assert.Equal(-61, wLan.GetSignalValue())
            ' Without a link, the SSID reads as empty and the signal value as Nothing rather than
            ' a number.
            Program.DeviceCommand("nolink")
            Assert.False(wLan.IsConnect())
            Assert.Equal("", wLan.GetSSID())
            Assert.Null(wLan.GetSignalValue())
        Finally
            ' Free runs even when an assertion fails, releasing what WLAN holds.
            wLan.Free()
        End Try
    End Sub
End Class

Public Class ClientTests
    <Fact>
    Public Sub AnswersOnlyAChunkThatIsExactlyGetType()
        Using host As New Host()
            Dim app As New Program("127.0.0.1", host.Port)
            Program.DeviceCommand("link TestAP -52")
            ' The connection is accepted but not yet answered, so the program waits in its
            ' authenticating state.
            host.Accept()
            app.WaitForUi(Function() app.Form.lblSocket.Text = "ソケット ： 認証中")
            ' GetType followed by CRLF is not an exact match: 1.5 s later nothing has been sent
            ' back and the label still shows authenticating.
            host.Send("GetType" & vbCrLf)
            Thread.Sleep(1500)
            Assert.Equal(0, host.Available())
            Assert.Equal("ソケット ： 認証中", app.OnUi(Function() app.Form.lblSocket.Text))
            ' The bare GetType then gets the type string and the connected label.
            host.Send("GetType")
            Assert.Equal("PM250", host.Receive())
            app.WaitForUi(Function() app.Form.lblSocket.Text = "ソケット ： 接続")
            app.Close()
        End Using
    End Sub
End Class
