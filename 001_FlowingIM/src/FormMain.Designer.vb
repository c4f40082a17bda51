<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormMain
    Inherits System.Windows.Forms.Form

    'Form 覆寫 Dispose 以清除元件清單。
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

    '為 Windows Form 設計工具的必要項
    Private components As System.ComponentModel.IContainer

    '注意: 以下為 Windows Form 設計工具所需的程序
    '可以使用 Windows Form 設計工具進行修改。
    '請不要使用程式碼編輯器進行修改。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FormMain))
        Me.tb_account = New System.Windows.Forms.TextBox
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.tb_password = New System.Windows.Forms.TextBox
        Me.lb_account = New System.Windows.Forms.Label
        Me.lb_password = New System.Windows.Forms.Label
        Me.lb_idletime = New System.Windows.Forms.Label
        Me.tb_idletime = New System.Windows.Forms.TextBox
        Me.btn_login = New System.Windows.Forms.Button
        Me.btn_logout = New System.Windows.Forms.Button
        Me.NotifyIcon1 = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.ContextMenuStrip1 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuexit = New System.Windows.Forms.ToolStripMenuItem
        Me.lb_msg = New System.Windows.Forms.Label
        Me.lb_sec = New System.Windows.Forms.Label
        Me.Timer2 = New System.Windows.Forms.Timer(Me.components)
        Me.Label_message = New System.Windows.Forms.Label
        Me.lb_portalurl = New System.Windows.Forms.Label
        Me.tb_portalurl = New System.Windows.Forms.TextBox
        Me.Timer3 = New System.Windows.Forms.Timer(Me.components)
        Me.ContextMenuStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'tb_account
        '
        Me.tb_account.Location = New System.Drawing.Point(111, 57)
        Me.tb_account.Name = "tb_account"
        Me.tb_account.Size = New System.Drawing.Size(100, 22)
        Me.tb_account.TabIndex = 1
        '
        'Timer1
        '
        Me.Timer1.Interval = 5000
        '
        'tb_password
        '
        Me.tb_password.Location = New System.Drawing.Point(111, 97)
        Me.tb_password.Name = "tb_password"
        Me.tb_password.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.tb_password.Size = New System.Drawing.Size(100, 22)
        Me.tb_password.TabIndex = 2
        Me.tb_password.UseSystemPasswordChar = True
        '
        'lb_account
        '
        Me.lb_account.AutoSize = True
        Me.lb_account.Location = New System.Drawing.Point(64, 60)
        Me.lb_account.Name = "lb_account"
        Me.lb_account.Size = New System.Drawing.Size(41, 12)
        Me.lb_account.TabIndex = 0
        Me.lb_account.Text = "帳號："
        '
        'lb_password
        '
        Me.lb_password.AutoSize = True
        Me.lb_password.Location = New System.Drawing.Point(64, 100)
        Me.lb_password.Name = "lb_password"
        Me.lb_password.Size = New System.Drawing.Size(41, 12)
        Me.lb_password.TabIndex = 0
        Me.lb_password.Text = "密碼："
        '
        'lb_idletime
        '
        Me.lb_idletime.AutoSize = True
        Me.lb_idletime.Location = New System.Drawing.Point(16, 139)
        Me.lb_idletime.Name = "lb_idletime"
        Me.lb_idletime.Size = New System.Drawing.Size(89, 12)
        Me.lb_idletime.TabIndex = 0
        Me.lb_idletime.Text = "訊息更新時間："
        '
        'tb_idletime
        '
        Me.tb_idletime.Location = New System.Drawing.Point(111, 136)
        Me.tb_idletime.Name = "tb_idletime"
        Me.tb_idletime.Size = New System.Drawing.Size(100, 22)
        Me.tb_idletime.TabIndex = 3
        '
        'btn_login
        '
        Me.btn_login.Location = New System.Drawing.Point(58, 203)
        Me.btn_login.Name = "btn_login"
        Me.btn_login.Size = New System.Drawing.Size(75, 23)
        Me.btn_login.TabIndex = 5
        Me.btn_login.Text = "讀取"
        Me.btn_login.UseVisualStyleBackColor = True
        '
        'btn_logout
        '
        Me.btn_logout.Location = New System.Drawing.Point(153, 203)
        Me.btn_logout.Name = "btn_logout"
        Me.btn_logout.Size = New System.Drawing.Size(75, 23)
        Me.btn_logout.TabIndex = 6
        Me.btn_logout.Text = "登出"
        Me.btn_logout.UseVisualStyleBackColor = True
        '
        'NotifyIcon1
        '
        Me.NotifyIcon1.ContextMenuStrip = Me.ContextMenuStrip1
        Me.NotifyIcon1.Icon = CType(resources.GetObject("NotifyIcon1.Icon"), System.Drawing.Icon)
        Me.NotifyIcon1.Text = "Flowing IM"
        Me.NotifyIcon1.Visible = True
        '
        'ContextMenuStrip1
        '
        Me.ContextMenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuexit})
        Me.ContextMenuStrip1.Name = "ContextMenuStrip1"
        Me.ContextMenuStrip1.Size = New System.Drawing.Size(101, 26)
        '
        'mnuexit
        '
        Me.mnuexit.Name = "mnuexit"
        Me.mnuexit.Size = New System.Drawing.Size(100, 22)
        Me.mnuexit.Text = "結束"
        '
        'lb_msg
        '
        Me.lb_msg.AutoSize = True
        Me.lb_msg.ForeColor = System.Drawing.Color.Red
        Me.lb_msg.Location = New System.Drawing.Point(68, 173)
        Me.lb_msg.Name = "lb_msg"
        Me.lb_msg.Size = New System.Drawing.Size(0, 12)
        Me.lb_msg.TabIndex = 0
        '
        'lb_sec
        '
        Me.lb_sec.AutoSize = True
        Me.lb_sec.Location = New System.Drawing.Point(217, 139)
        Me.lb_sec.Name = "lb_sec"
        Me.lb_sec.Size = New System.Drawing.Size(17, 12)
        Me.lb_sec.TabIndex = 0
        Me.lb_sec.Text = "秒"
        '
        'Timer2
        '
        Me.Timer2.Interval = 3600000
        '
        'Label_message
        '
        Me.Label_message.AutoSize = True
        Me.Label_message.ForeColor = System.Drawing.Color.Red
        Me.Label_message.Location = New System.Drawing.Point(1, 0)
        Me.Label_message.Name = "Label_message"
        Me.Label_message.Size = New System.Drawing.Size(0, 12)
        Me.Label_message.TabIndex = 0
        '
        'lb_portalurl
        '
        Me.lb_portalurl.AutoSize = True
        Me.lb_portalurl.Location = New System.Drawing.Point(29, 25)
        Me.lb_portalurl.Name = "lb_portalurl"
        Me.lb_portalurl.Size = New System.Drawing.Size(76, 12)
        Me.lb_portalurl.TabIndex = 0
        Me.lb_portalurl.Text = "入口網URL："
        '
        'tb_portalurl
        '
        Me.tb_portalurl.Location = New System.Drawing.Point(111, 22)
        Me.tb_portalurl.Name = "tb_portalurl"
        Me.tb_portalurl.Size = New System.Drawing.Size(100, 22)
        Me.tb_portalurl.TabIndex = 0
        '
        'Timer3
        '
        Me.Timer3.Interval = 60000
        '
        'FormMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(291, 259)
        Me.Controls.Add(Me.tb_portalurl)
        Me.Controls.Add(Me.Label_message)
        Me.Controls.Add(Me.lb_portalurl)
        Me.Controls.Add(Me.lb_sec)
        Me.Controls.Add(Me.lb_msg)
        Me.Controls.Add(Me.tb_idletime)
        Me.Controls.Add(Me.btn_logout)
        Me.Controls.Add(Me.lb_account)
        Me.Controls.Add(Me.tb_password)
        Me.Controls.Add(Me.btn_login)
        Me.Controls.Add(Me.lb_idletime)
        Me.Controls.Add(Me.lb_password)
        Me.Controls.Add(Me.tb_account)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "FormMain"
        Me.Text = "Flowing IM"
        Me.ContextMenuStrip1.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents tb_account As System.Windows.Forms.TextBox
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents tb_password As System.Windows.Forms.TextBox
    Friend WithEvents lb_account As System.Windows.Forms.Label
    Friend WithEvents lb_password As System.Windows.Forms.Label
    Friend WithEvents lb_idletime As System.Windows.Forms.Label
    Friend WithEvents tb_idletime As System.Windows.Forms.TextBox
    Friend WithEvents btn_login As System.Windows.Forms.Button
    Friend WithEvents btn_logout As System.Windows.Forms.Button
    Friend WithEvents NotifyIcon1 As System.Windows.Forms.NotifyIcon
    Friend WithEvents ContextMenuStrip1 As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuexit As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents lb_msg As System.Windows.Forms.Label
    Friend WithEvents lb_sec As System.Windows.Forms.Label
    Friend WithEvents Timer2 As System.Windows.Forms.Timer
    Friend WithEvents Label_message As System.Windows.Forms.Label
    Friend WithEvents lb_portalurl As System.Windows.Forms.Label
    Friend WithEvents tb_portalurl As System.Windows.Forms.TextBox
    Friend WithEvents Timer3 As System.Windows.Forms.Timer

End Class
