Namespace iSetup
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DownLoadStatus
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub
    Friend WithEvents lblMessage As System.Windows.Forms.Label
    Friend WithEvents btnStop As System.Windows.Forms.Button
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Friend WithEvents tmeUpdate As System.Windows.Forms.Timer
    Friend WithEvents ptbLogo As System.Windows.Forms.PictureBox
    Friend WithEvents lblFileMsg As System.Windows.Forms.Label
    Friend WithEvents pgbCurrent As System.Windows.Forms.ProgressBar
    Private components As System.ComponentModel.IContainer
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(DownLoadStatus))
        Me.ptbLogo = New System.Windows.Forms.PictureBox
        Me.lblMessage = New System.Windows.Forms.Label
        Me.btnStop = New System.Windows.Forms.Button
        Me.tmeUpdate = New System.Windows.Forms.Timer(Me.components)
        Me.lblFileMsg = New System.Windows.Forms.Label
        Me.pgbCurrent = New System.Windows.Forms.ProgressBar
        CType(Me.ptbLogo, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'ptbLogo
        '
        Me.ptbLogo.BackColor = System.Drawing.Color.Transparent
        Me.ptbLogo.Image = CType(resources.GetObject("ptbLogo.Image"), System.Drawing.Image)
        Me.ptbLogo.Location = New System.Drawing.Point(16, 16)
        Me.ptbLogo.Name = "ptbLogo"
        Me.ptbLogo.Size = New System.Drawing.Size(48, 48)
        Me.ptbLogo.TabIndex = 0
        Me.ptbLogo.TabStop = False
        '
        'lblMessage
        '
        Me.lblMessage.AutoSize = True
        Me.lblMessage.BackColor = System.Drawing.Color.Transparent
        Me.lblMessage.Font = New System.Drawing.Font("宋体", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.lblMessage.Location = New System.Drawing.Point(112, 24)
        Me.lblMessage.Name = "lblMessage"
        Me.lblMessage.Size = New System.Drawing.Size(147, 14)
        Me.lblMessage.TabIndex = 1
        Me.lblMessage.Text = "正在安装最新版本……"
        '
        'btnStop
        '
        Me.btnStop.Location = New System.Drawing.Point(376, 104)
        Me.btnStop.Name = "btnStop"
        Me.btnStop.Size = New System.Drawing.Size(75, 24)
        Me.btnStop.TabIndex = 6
        Me.btnStop.Text = "停止"
        '
        'tmeUpdate
        '
        Me.tmeUpdate.Interval = 10
        '
        'lblFileMsg
        '
        Me.lblFileMsg.BackColor = System.Drawing.Color.Transparent
        Me.lblFileMsg.Location = New System.Drawing.Point(88, 112)
        Me.lblFileMsg.Name = "lblFileMsg"
        Me.lblFileMsg.Size = New System.Drawing.Size(248, 16)
        Me.lblFileMsg.TabIndex = 8
        '
        'pgbCurrent
        '
        Me.pgbCurrent.Location = New System.Drawing.Point(88, 56)
        Me.pgbCurrent.Maximum = 1000
        Me.pgbCurrent.Name = "pgbCurrent"
        Me.pgbCurrent.Size = New System.Drawing.Size(360, 20)
        Me.pgbCurrent.TabIndex = 9
        '
        'DownLoadStatus
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(6, 14)
        Me.ClientSize = New System.Drawing.Size(472, 141)
        Me.Controls.Add(Me.pgbCurrent)
        Me.Controls.Add(Me.lblFileMsg)
        Me.Controls.Add(Me.btnStop)
        Me.Controls.Add(Me.lblMessage)
        Me.Controls.Add(Me.ptbLogo)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "DownLoadStatus"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = " 启网智能客户端安装程序"
        CType(Me.ptbLogo, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
End Namespace
