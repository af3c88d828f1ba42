' Example of App's settings: prints the five settings, then sets those given on the command line
' as NAME=VALUE and saves them, for the next run to print.
Module SettingsExample
    Sub Main(ByVal args() As String)
        Dim settings As My.MySettings = My.MySettings.Default
        Console.WriteLine("SockPortNo = " & settings.SockPortNo)
        Console.WriteLine("SockIpAddr = " & settings.SockIpAddr)
        Console.WriteLine("EnterPlus = " & settings.EnterPlus)
        Console.WriteLine("MaxConn = " & settings.MaxConn)
        Console.WriteLine("ApostPlus = " & settings.ApostPlus)
        For Each arg As String In args
            Dim pair() As String = arg.Split("="c)
            settings(pair(0)) = Convert.ChangeType(pair(1), settings(pair(0)).GetType())
        Next
        If args.Length > 0 Then
            settings.Save()
            Console.WriteLine("saved")
        End If
    End Sub
End Module
