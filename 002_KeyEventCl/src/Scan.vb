' Wraps a BCD.net CBScanner: the constructor enables it with automatic scanning off, each scan
' with zero err is handed to Form1.Instance.Scanned, and Free disposes the scanner.
Imports BCD.net

Public Class Scan

    Private WithEvents BScanner As CBScanner

    'コンストラクタ
    Public Sub New()
        BScanner = New CBScanner

        '機能を有効にする
        BScanner.Enable(True)

        '自動読込を無効にする
        BScanner.EnableAutoScan(False)
    End Sub

    'デストラクタ
    Public Sub Free()
        BScanner.Dispose()
        BScanner = Nothing
    End Sub

    'スキャン完了イベント
    Private Sub BScanner_OnScanned(ByVal data As String, ByVal nLen As UInteger, ByVal barType As Integer, ByVal err As Long) Handles BScanner.OnScanned
        ' Reads with a nonzero err are dropped without notice.
        If (err = 0) Then
            '読込成功
            Form1.Instance.Scanned(data)
        End If
    End Sub
End Class
