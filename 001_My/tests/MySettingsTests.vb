''' <summary>
''' Saves an address and EnterPlus through one MySettings instance, then checks that a new instance
''' reads both back and that SockPortNo, left unset, reads "6789".
''' </summary>
Public Class MySettingsTests
    <Fact>
    Public Sub SavedValuesAreReadByANewInstance()
        Dim settings As New My.MySettings()
        settings.SockIpAddr = "127.0.0.1"
        settings.EnterPlus = True
        settings.Save()
        Dim read As New My.MySettings()
        Assert.Equal("127.0.0.1", read.SockIpAddr)
        Assert.True(read.EnterPlus)
        Assert.Equal("6789", read.SockPortNo)
    End Sub
End Class
