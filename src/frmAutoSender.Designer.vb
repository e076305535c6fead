<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmAutoSender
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmAutoSender))
        Me.bwLockFile = New System.ComponentModel.BackgroundWorker()
        Me.btnStop = New System.Windows.Forms.Button()
        Me.bwSend = New System.ComponentModel.BackgroundWorker()
        Me.prgOneMail = New System.Windows.Forms.ProgressBar()
        Me.prgCust = New System.Windows.Forms.ProgressBar()
        Me.lblSendCount = New System.Windows.Forms.Label()
        Me.lblSendCust = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'bwLockFile
        '
        Me.bwLockFile.WorkerReportsProgress = True
        Me.bwLockFile.WorkerSupportsCancellation = True
        '
        'btnStop
        '
        Me.btnStop.BackColor = System.Drawing.Color.White
        Me.btnStop.Location = New System.Drawing.Point(394, 77)
        Me.btnStop.Name = "btnStop"
        Me.btnStop.Size = New System.Drawing.Size(75, 23)
        Me.btnStop.TabIndex = 0
        Me.btnStop.Text = "中止"
        Me.btnStop.UseVisualStyleBackColor = False
        '
        'bwSend
        '
        Me.bwSend.WorkerReportsProgress = True
        Me.bwSend.WorkerSupportsCancellation = True
        '
        'prgOneMail
        '
        Me.prgOneMail.BackColor = System.Drawing.Color.White
        Me.prgOneMail.ForeColor = System.Drawing.Color.Lime
        Me.prgOneMail.Location = New System.Drawing.Point(15, 28)
        Me.prgOneMail.Name = "prgOneMail"
        Me.prgOneMail.Size = New System.Drawing.Size(454, 10)
        Me.prgOneMail.TabIndex = 1
        '
        'prgCust
        '
        Me.prgCust.BackColor = System.Drawing.Color.White
        Me.prgCust.ForeColor = System.Drawing.Color.Lime
        Me.prgCust.Location = New System.Drawing.Point(15, 61)
        Me.prgCust.Name = "prgCust"
        Me.prgCust.Size = New System.Drawing.Size(454, 10)
        Me.prgCust.TabIndex = 2
        '
        'lblSendCount
        '
        Me.lblSendCount.AutoSize = True
        Me.lblSendCount.Font = New System.Drawing.Font("MS UI Gothic", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.lblSendCount.ForeColor = System.Drawing.Color.White
        Me.lblSendCount.Location = New System.Drawing.Point(12, 42)
        Me.lblSendCount.Name = "lblSendCount"
        Me.lblSendCount.Size = New System.Drawing.Size(32, 16)
        Me.lblSendCount.TabIndex = 3
        Me.lblSendCount.Text = "0/0"
        Me.lblSendCount.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblSendCust
        '
        Me.lblSendCust.AutoSize = True
        Me.lblSendCust.Font = New System.Drawing.Font("MS UI Gothic", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.lblSendCust.ForeColor = System.Drawing.Color.White
        Me.lblSendCust.Location = New System.Drawing.Point(12, 9)
        Me.lblSendCust.Name = "lblSendCust"
        Me.lblSendCust.Size = New System.Drawing.Size(43, 16)
        Me.lblSendCust.TabIndex = 4
        Me.lblSendCust.Text = "テスト"
        Me.lblSendCust.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'frmAutoSender
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(478, 104)
        Me.Controls.Add(Me.lblSendCust)
        Me.Controls.Add(Me.lblSendCount)
        Me.Controls.Add(Me.prgCust)
        Me.Controls.Add(Me.prgOneMail)
        Me.Controls.Add(Me.btnStop)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "frmAutoSender"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "メール送信中"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents bwLockFile As System.ComponentModel.BackgroundWorker
    Friend WithEvents btnStop As System.Windows.Forms.Button
    Friend WithEvents bwSend As System.ComponentModel.BackgroundWorker
    Friend WithEvents prgOneMail As System.Windows.Forms.ProgressBar
    Friend WithEvents prgCust As System.Windows.Forms.ProgressBar
    Friend WithEvents lblSendCount As System.Windows.Forms.Label
    Friend WithEvents lblSendCust As System.Windows.Forms.Label

End Class
