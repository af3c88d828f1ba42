<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
   Inherits System.Windows.Forms.Form

   'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
   <System.Diagnostics.DebuggerNonUserCode()> _
   Protected Overrides Sub Dispose(ByVal disposing As Boolean)
      Try
         If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
         End If
      Finally
         MyBase.Dispose(disposing)
      End Try
   End Sub

   'Windows フォーム デザイナーで必要です。
   Private components As System.ComponentModel.IContainer

   'メモ: 以下のプロシージャは Windows フォーム デザイナーで必要です。
   'Windows フォーム デザイナーを使用して変更できます。  
   'コード エディターを使って変更しないでください。
   <System.Diagnostics.DebuggerStepThrough()> _
   Private Sub InitializeComponent()
      Me.TimerIcon = New System.Windows.Forms.Timer
      Me.Timer1 = New System.Windows.Forms.Timer
      Me.btnClose = New System.Windows.Forms.Button
      Me.btnApply = New System.Windows.Forms.Button
      Me.Label1 = New System.Windows.Forms.Label
      Me.Label2 = New System.Windows.Forms.Label
      Me.lblWLAN = New System.Windows.Forms.Label
      Me.lblSSID = New System.Windows.Forms.Label
      Me.lblRxLevel = New System.Windows.Forms.Label
      Me.lblSocket = New System.Windows.Forms.Label
      Me.txtPortNo = New KeyEventCl.NumTextBox
      Me.txtIPAddr = New KeyEventCl.NumTextBox
      Me.btnClear = New System.Windows.Forms.Button
      Me.SuspendLayout()
      '
      'Timer1
      '
      Me.Timer1.Enabled = True
      Me.Timer1.Interval = 1000
      '
      'btnClose
      '
      Me.btnClose.Location = New System.Drawing.Point(10, 173)
      Me.btnClose.Name = "btnClose"
      Me.btnClose.Size = New System.Drawing.Size(50, 21)
      Me.btnClose.TabIndex = 11
      Me.btnClose.Text = "閉じる"
      '
      'btnApply
      '
      Me.btnApply.Location = New System.Drawing.Point(174, 173)
      Me.btnApply.Name = "btnApply"
      Me.btnApply.Size = New System.Drawing.Size(49, 21)
      Me.btnApply.TabIndex = 12
      Me.btnApply.Text = "適用"
      '
      'Label1
      '
      Me.Label1.Location = New System.Drawing.Point(20, 109)
      Me.Label1.Name = "Label1"
      Me.Label1.Size = New System.Drawing.Size(90, 20)
      Me.Label1.Text = "サーバアドレス"
      '
      'Label2
      '
      Me.Label2.Location = New System.Drawing.Point(20, 138)
      Me.Label2.Name = "Label2"
      Me.Label2.Size = New System.Drawing.Size(90, 20)
      Me.Label2.Text = "ポート"
      '
      'lblWLAN
      '
      Me.lblWLAN.Location = New System.Drawing.Point(10, 12)
      Me.lblWLAN.Name = "lblWLAN"
      Me.lblWLAN.Size = New System.Drawing.Size(203, 20)
      Me.lblWLAN.Text = "無線LAN"
      '
      'lblSSID
      '
      Me.lblSSID.Location = New System.Drawing.Point(20, 32)
      Me.lblSSID.Name = "lblSSID"
      Me.lblSSID.Size = New System.Drawing.Size(203, 20)
      Me.lblSSID.Text = "SSID:"
      '
      'lblRxLevel
      '
      Me.lblRxLevel.Location = New System.Drawing.Point(20, 52)
      Me.lblRxLevel.Name = "lblRxLevel"
      Me.lblRxLevel.Size = New System.Drawing.Size(203, 20)
      Me.lblRxLevel.Text = "電波強度："
      '
      'lblSocket
      '
      Me.lblSocket.Location = New System.Drawing.Point(10, 88)
      Me.lblSocket.Name = "lblSocket"
      Me.lblSocket.Size = New System.Drawing.Size(100, 18)
      Me.lblSocket.Text = "ソケット"
      '
      'txtPortNo
      '
      Me.txtPortNo.Location = New System.Drawing.Point(103, 135)
      Me.txtPortNo.Name = "txtPortNo"
      Me.txtPortNo.Size = New System.Drawing.Size(110, 23)
      Me.txtPortNo.TabIndex = 19
      '
      'txtIPAddr
      '
      Me.txtIPAddr.Location = New System.Drawing.Point(103, 106)
      Me.txtIPAddr.Name = "txtIPAddr"
      Me.txtIPAddr.Size = New System.Drawing.Size(110, 23)
      Me.txtIPAddr.TabIndex = 16
      '
      'btnClear
      '
      Me.btnClear.Location = New System.Drawing.Point(87, 173)
      Me.btnClear.Name = "btnClear"
      Me.btnClear.Size = New System.Drawing.Size(55, 21)
      Me.btnClear.TabIndex = 23
      Me.btnClear.Text = "クリア"
      '
      'Form1
      '
      Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
      Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
      Me.AutoScroll = True
      Me.ClientSize = New System.Drawing.Size(238, 204)
      Me.Controls.Add(Me.btnClear)
      Me.Controls.Add(Me.lblRxLevel)
      Me.Controls.Add(Me.lblSSID)
      Me.Controls.Add(Me.lblWLAN)
      Me.Controls.Add(Me.txtPortNo)
      Me.Controls.Add(Me.txtIPAddr)
      Me.Controls.Add(Me.btnApply)
      Me.Controls.Add(Me.btnClose)
      Me.Controls.Add(Me.Label1)
      Me.Controls.Add(Me.Label2)
      Me.Controls.Add(Me.lblSocket)
      Me.MaximizeBox = False
      Me.MinimizeBox = False
      Me.Name = "Form1"
      Me.Text = "Form1"
      Me.ResumeLayout(False)

   End Sub
   Friend WithEvents TimerIcon As System.Windows.Forms.Timer
   Friend WithEvents Timer1 As System.Windows.Forms.Timer
   Friend WithEvents btnClose As System.Windows.Forms.Button
   Friend WithEvents btnApply As System.Windows.Forms.Button
   Friend WithEvents Label1 As System.Windows.Forms.Label
   Friend WithEvents Label2 As System.Windows.Forms.Label
   Friend WithEvents txtIPAddr As KeyEventCl.NumTextBox
   Friend WithEvents txtPortNo As KeyEventCl.NumTextBox
   Friend WithEvents lblWLAN As System.Windows.Forms.Label
   Friend WithEvents lblSSID As System.Windows.Forms.Label
   Friend WithEvents lblRxLevel As System.Windows.Forms.Label
   Friend WithEvents lblSocket As System.Windows.Forms.Label
   Friend WithEvents btnClear As System.Windows.Forms.Button

End Class
