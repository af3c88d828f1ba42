' Passes window messages whose ID equals msgIdicon or msgIdmenu to MsgProcessed subscribers, after
' the base MessageWindow handling has run.
Imports Microsoft.WindowsCE.Forms

Friend Class EventWindow
    Inherits Microsoft.WindowsCE.Forms.MessageWindow

    Public Event MsgProcessed As MsgProcessedEventHandler
    Public msgIdicon As Integer
    Public msgIdmenu As Integer

    Public Delegate Sub MsgProcessedEventHandler(ByRef msg As Microsoft.WindowsCE.Forms.Message)

    Protected Overrides Sub WndProc(ByRef m As Microsoft.WindowsCE.Forms.Message)
        MyBase.WndProc(m)

        ' Handlers receive the message by reference, so any change they make reaches m.
        If m.Msg = msgIdicon Or m.Msg = msgIdmenu Then
            MsgProcessedEvent.Invoke(m)
        End If
    End Sub
End Class
