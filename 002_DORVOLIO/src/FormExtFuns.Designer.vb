<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormExtFuns
    Inherits System.Windows.Forms.Form

    'Form 重写 Dispose，以清理组件列表。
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

    'Windows 窗体设计器所必需的
    Private components As System.ComponentModel.IContainer

    '注意: 以下过程是 Windows 窗体设计器所必需的
    '可以使用 Windows 窗体设计器修改它。  
    '不要使用代码编辑器修改它。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FormExtFuns))
        Me.btnNewToken = New System.Windows.Forms.Button()
        Me.btnCajon2 = New System.Windows.Forms.Button()
        Me.打印服务器ToolStripMenuItem = New System.Windows.Forms.Button()
        Me.ButtonSyncPhoto = New System.Windows.Forms.Button()
        Me.ToolStrip服务状态 = New System.Windows.Forms.Label()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.自动启动打印服务器ToolStripMenuItem = New System.Windows.Forms.CheckBox()
        Me.CheckBoxPDF = New System.Windows.Forms.CheckBox()
        Me.btnCHN2 = New System.Windows.Forms.Button()
        Me.btnES2 = New System.Windows.Forms.Button()
        Me.FlowLayoutPanel1 = New System.Windows.Forms.FlowLayoutPanel()
        Me.btnReprint = New System.Windows.Forms.Button()
        Me.btnTest100 = New System.Windows.Forms.Button()
        Me.btnTest101 = New System.Windows.Forms.Button()
        Me.btnTest102 = New System.Windows.Forms.Button()
        Me.txtCFG = New System.Windows.Forms.TextBox()
        Me.txtLog = New System.Windows.Forms.TextBox()
        Me.Label信息 = New System.Windows.Forms.Label()
        Me.ProgressBar1 = New System.Windows.Forms.ProgressBar()
        Me.TimerChkWebPrint = New System.Windows.Forms.Timer(Me.components)
        Me.ContextMenuStrip1 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.显示界面ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.隐藏ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.退出ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.NotifyIcon1 = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.Panel1.SuspendLayout()
        Me.FlowLayoutPanel1.SuspendLayout()
        Me.ContextMenuStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'btnNewToken
        '
        Me.btnNewToken.BackColor = System.Drawing.Color.White
        Me.btnNewToken.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnNewToken.Font = New System.Drawing.Font("Arial", 9.0!)
        Me.btnNewToken.ForeColor = System.Drawing.Color.Black
        Me.btnNewToken.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.btnNewToken.Location = New System.Drawing.Point(6, 150)
        Me.btnNewToken.Margin = New System.Windows.Forms.Padding(6)
        Me.btnNewToken.Name = "btnNewToken"
        Me.btnNewToken.Size = New System.Drawing.Size(60, 60)
        Me.btnNewToken.TabIndex = 10
        Me.btnNewToken.Tag = "Cajon"
        Me.btnNewToken.Text = "新TOKEN"
        Me.btnNewToken.UseVisualStyleBackColor = False
        '
        'btnCajon2
        '
        Me.btnCajon2.BackColor = System.Drawing.Color.White
        Me.btnCajon2.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnCajon2.Font = New System.Drawing.Font("Arial", 12.0!)
        Me.btnCajon2.ForeColor = System.Drawing.Color.Black
        Me.btnCajon2.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.btnCajon2.Location = New System.Drawing.Point(6, 78)
        Me.btnCajon2.Margin = New System.Windows.Forms.Padding(6)
        Me.btnCajon2.Name = "btnCajon2"
        Me.btnCajon2.Size = New System.Drawing.Size(60, 60)
        Me.btnCajon2.TabIndex = 9
        Me.btnCajon2.Tag = "Cajon"
        Me.btnCajon2.Text = "钱箱"
        Me.btnCajon2.UseVisualStyleBackColor = False
        '
        '打印服务器ToolStripMenuItem
        '
        Me.打印服务器ToolStripMenuItem.BackColor = System.Drawing.Color.White
        Me.打印服务器ToolStripMenuItem.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.打印服务器ToolStripMenuItem.Font = New System.Drawing.Font("Arial", 10.0!)
        Me.打印服务器ToolStripMenuItem.ForeColor = System.Drawing.Color.Black
        Me.打印服务器ToolStripMenuItem.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.打印服务器ToolStripMenuItem.Location = New System.Drawing.Point(6, 6)
        Me.打印服务器ToolStripMenuItem.Margin = New System.Windows.Forms.Padding(6)
        Me.打印服务器ToolStripMenuItem.Name = "打印服务器ToolStripMenuItem"
        Me.打印服务器ToolStripMenuItem.Size = New System.Drawing.Size(60, 60)
        Me.打印服务器ToolStripMenuItem.TabIndex = 80
        Me.打印服务器ToolStripMenuItem.Tag = "Cajon"
        Me.打印服务器ToolStripMenuItem.Text = "打印服务器"
        Me.打印服务器ToolStripMenuItem.UseVisualStyleBackColor = False
        '
        'ButtonSyncPhoto
        '
        Me.ButtonSyncPhoto.BackColor = System.Drawing.Color.White
        Me.ButtonSyncPhoto.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.ButtonSyncPhoto.Font = New System.Drawing.Font("Arial", 9.0!)
        Me.ButtonSyncPhoto.ForeColor = System.Drawing.Color.Black
        Me.ButtonSyncPhoto.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.ButtonSyncPhoto.Location = New System.Drawing.Point(78, 78)
        Me.ButtonSyncPhoto.Margin = New System.Windows.Forms.Padding(6)
        Me.ButtonSyncPhoto.Name = "ButtonSyncPhoto"
        Me.ButtonSyncPhoto.Size = New System.Drawing.Size(60, 60)
        Me.ButtonSyncPhoto.TabIndex = 79
        Me.ButtonSyncPhoto.Tag = "Cajon"
        Me.ButtonSyncPhoto.Text = "PDF"
        Me.ButtonSyncPhoto.UseVisualStyleBackColor = False
        '
        'ToolStrip服务状态
        '
        Me.ToolStrip服务状态.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.ToolStrip服务状态.Location = New System.Drawing.Point(6, 0)
        Me.ToolStrip服务状态.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
        Me.ToolStrip服务状态.Name = "ToolStrip服务状态"
        Me.ToolStrip服务状态.Padding = New System.Windows.Forms.Padding(2)
        Me.ToolStrip服务状态.Size = New System.Drawing.Size(119, 31)
        Me.ToolStrip服务状态.TabIndex = 82
        Me.ToolStrip服务状态.Text = "状态"
        Me.ToolStrip服务状态.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.Color.White
        Me.Panel1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Panel1.Controls.Add(Me.自动启动打印服务器ToolStripMenuItem)
        Me.Panel1.Controls.Add(Me.ToolStrip服务状态)
        Me.Panel1.Controls.Add(Me.CheckBoxPDF)
        Me.Panel1.Location = New System.Drawing.Point(150, 6)
        Me.Panel1.Margin = New System.Windows.Forms.Padding(6)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(132, 60)
        Me.Panel1.TabIndex = 87
        '
        '自动启动打印服务器ToolStripMenuItem
        '
        Me.自动启动打印服务器ToolStripMenuItem.AutoSize = True
        Me.自动启动打印服务器ToolStripMenuItem.Checked = Global.DORVOLIO.My.MySettings.Default.AutoStartPrintServer
        Me.自动启动打印服务器ToolStripMenuItem.DataBindings.Add(New System.Windows.Forms.Binding("Checked", Global.DORVOLIO.My.MySettings.Default, "AutoStartPrintServer", True, System.Windows.Forms.DataSourceUpdateMode.OnPropertyChanged))
        Me.自动启动打印服务器ToolStripMenuItem.Font = New System.Drawing.Font("Arial", 9.0!)
        Me.自动启动打印服务器ToolStripMenuItem.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.自动启动打印服务器ToolStripMenuItem.Location = New System.Drawing.Point(61, 36)
        Me.自动启动打印服务器ToolStripMenuItem.Margin = New System.Windows.Forms.Padding(6)
        Me.自动启动打印服务器ToolStripMenuItem.Name = "自动启动打印服务器ToolStripMenuItem"
        Me.自动启动打印服务器ToolStripMenuItem.Padding = New System.Windows.Forms.Padding(12, 2, 2, 2)
        Me.自动启动打印服务器ToolStripMenuItem.Size = New System.Drawing.Size(64, 23)
        Me.自动启动打印服务器ToolStripMenuItem.TabIndex = 81
        Me.自动启动打印服务器ToolStripMenuItem.Text = "Auto"
        Me.自动启动打印服务器ToolStripMenuItem.UseVisualStyleBackColor = True
        '
        'CheckBoxPDF
        '
        Me.CheckBoxPDF.AutoSize = True
        Me.CheckBoxPDF.Checked = Global.DORVOLIO.My.MySettings.Default.PDF
        Me.CheckBoxPDF.DataBindings.Add(New System.Windows.Forms.Binding("Checked", Global.DORVOLIO.My.MySettings.Default, "PDF", True, System.Windows.Forms.DataSourceUpdateMode.OnPropertyChanged))
        Me.CheckBoxPDF.Font = New System.Drawing.Font("Arial", 9.0!)
        Me.CheckBoxPDF.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.CheckBoxPDF.Location = New System.Drawing.Point(8, 38)
        Me.CheckBoxPDF.Name = "CheckBoxPDF"
        Me.CheckBoxPDF.Size = New System.Drawing.Size(50, 19)
        Me.CheckBoxPDF.TabIndex = 93
        Me.CheckBoxPDF.Text = "PDF"
        Me.CheckBoxPDF.UseVisualStyleBackColor = True
        '
        'btnCHN2
        '
        Me.btnCHN2.BackColor = System.Drawing.Color.White
        Me.btnCHN2.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnCHN2.Font = New System.Drawing.Font("Arial", 9.0!)
        Me.btnCHN2.ForeColor = System.Drawing.Color.Black
        Me.btnCHN2.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.btnCHN2.Location = New System.Drawing.Point(150, 78)
        Me.btnCHN2.Margin = New System.Windows.Forms.Padding(6)
        Me.btnCHN2.Name = "btnCHN2"
        Me.btnCHN2.Size = New System.Drawing.Size(60, 60)
        Me.btnCHN2.TabIndex = 77
        Me.btnCHN2.Text = "中文"
        Me.btnCHN2.UseVisualStyleBackColor = False
        '
        'btnES2
        '
        Me.btnES2.BackColor = System.Drawing.Color.White
        Me.btnES2.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnES2.Font = New System.Drawing.Font("Arial", 9.0!)
        Me.btnES2.ForeColor = System.Drawing.Color.Black
        Me.btnES2.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.btnES2.Location = New System.Drawing.Point(222, 78)
        Me.btnES2.Margin = New System.Windows.Forms.Padding(6)
        Me.btnES2.Name = "btnES2"
        Me.btnES2.Size = New System.Drawing.Size(60, 60)
        Me.btnES2.TabIndex = 78
        Me.btnES2.Text = "Español"
        Me.btnES2.UseVisualStyleBackColor = False
        '
        'FlowLayoutPanel1
        '
        Me.FlowLayoutPanel1.Controls.Add(Me.打印服务器ToolStripMenuItem)
        Me.FlowLayoutPanel1.Controls.Add(Me.btnReprint)
        Me.FlowLayoutPanel1.Controls.Add(Me.Panel1)
        Me.FlowLayoutPanel1.Controls.Add(Me.btnCajon2)
        Me.FlowLayoutPanel1.Controls.Add(Me.ButtonSyncPhoto)
        Me.FlowLayoutPanel1.Controls.Add(Me.btnCHN2)
        Me.FlowLayoutPanel1.Controls.Add(Me.btnES2)
        Me.FlowLayoutPanel1.Controls.Add(Me.btnNewToken)
        Me.FlowLayoutPanel1.Controls.Add(Me.btnTest100)
        Me.FlowLayoutPanel1.Controls.Add(Me.btnTest101)
        Me.FlowLayoutPanel1.Controls.Add(Me.btnTest102)
        Me.FlowLayoutPanel1.Controls.Add(Me.txtCFG)
        Me.FlowLayoutPanel1.Controls.Add(Me.txtLog)
        Me.FlowLayoutPanel1.Controls.Add(Me.Label信息)
        Me.FlowLayoutPanel1.Controls.Add(Me.ProgressBar1)
        Me.FlowLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.FlowLayoutPanel1.Location = New System.Drawing.Point(0, 0)
        Me.FlowLayoutPanel1.Name = "FlowLayoutPanel1"
        Me.FlowLayoutPanel1.Size = New System.Drawing.Size(291, 466)
        Me.FlowLayoutPanel1.TabIndex = 90
        '
        'btnReprint
        '
        Me.btnReprint.BackColor = System.Drawing.Color.White
        Me.btnReprint.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnReprint.Font = New System.Drawing.Font("Arial", 9.0!)
        Me.btnReprint.ForeColor = System.Drawing.Color.Black
        Me.btnReprint.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.btnReprint.Location = New System.Drawing.Point(78, 6)
        Me.btnReprint.Margin = New System.Windows.Forms.Padding(6)
        Me.btnReprint.Name = "btnReprint"
        Me.btnReprint.Size = New System.Drawing.Size(60, 60)
        Me.btnReprint.TabIndex = 89
        Me.btnReprint.Text = "重打"
        Me.btnReprint.UseVisualStyleBackColor = False
        '
        'btnTest100
        '
        Me.btnTest100.BackColor = System.Drawing.Color.White
        Me.btnTest100.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnTest100.Font = New System.Drawing.Font("Arial", 9.0!)
        Me.btnTest100.ForeColor = System.Drawing.Color.Black
        Me.btnTest100.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.btnTest100.Location = New System.Drawing.Point(78, 150)
        Me.btnTest100.Margin = New System.Windows.Forms.Padding(6)
        Me.btnTest100.Name = "btnTest100"
        Me.btnTest100.Size = New System.Drawing.Size(60, 60)
        Me.btnTest100.TabIndex = 90
        Me.btnTest100.Text = "测试50单线程"
        Me.btnTest100.UseVisualStyleBackColor = False
        '
        'btnTest101
        '
        Me.btnTest101.BackColor = System.Drawing.Color.White
        Me.btnTest101.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnTest101.Font = New System.Drawing.Font("Arial", 9.0!)
        Me.btnTest101.ForeColor = System.Drawing.Color.Black
        Me.btnTest101.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.btnTest101.Location = New System.Drawing.Point(150, 150)
        Me.btnTest101.Margin = New System.Windows.Forms.Padding(6)
        Me.btnTest101.Name = "btnTest101"
        Me.btnTest101.Size = New System.Drawing.Size(60, 60)
        Me.btnTest101.TabIndex = 93
        Me.btnTest101.Text = "测试50多线程"
        Me.btnTest101.UseVisualStyleBackColor = False
        '
        'btnTest102
        '
        Me.btnTest102.BackColor = System.Drawing.Color.White
        Me.btnTest102.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnTest102.Font = New System.Drawing.Font("Arial", 9.0!)
        Me.btnTest102.ForeColor = System.Drawing.Color.Black
        Me.btnTest102.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.btnTest102.Location = New System.Drawing.Point(222, 150)
        Me.btnTest102.Margin = New System.Windows.Forms.Padding(6)
        Me.btnTest102.Name = "btnTest102"
        Me.btnTest102.Size = New System.Drawing.Size(60, 60)
        Me.btnTest102.TabIndex = 94
        Me.btnTest102.Text = "测试50线程池6"
        Me.btnTest102.UseVisualStyleBackColor = False
        '
        'txtCFG
        '
        Me.txtCFG.Location = New System.Drawing.Point(3, 219)
        Me.txtCFG.Multiline = True
        Me.txtCFG.Name = "txtCFG"
        Me.txtCFG.Size = New System.Drawing.Size(279, 25)
        Me.txtCFG.TabIndex = 88
        '
        'txtLog
        '
        Me.txtLog.Location = New System.Drawing.Point(3, 250)
        Me.txtLog.Multiline = True
        Me.txtLog.Name = "txtLog"
        Me.txtLog.Size = New System.Drawing.Size(279, 142)
        Me.txtLog.TabIndex = 95
        '
        'Label信息
        '
        Me.Label信息.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label信息.BackColor = System.Drawing.Color.Bisque
        Me.Label信息.ForeColor = System.Drawing.Color.Maroon
        Me.Label信息.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.Label信息.Location = New System.Drawing.Point(3, 395)
        Me.Label信息.Name = "Label信息"
        Me.Label信息.Size = New System.Drawing.Size(279, 47)
        Me.Label信息.TabIndex = 91
        Me.Label信息.Text = "信息"
        Me.Label信息.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'ProgressBar1
        '
        Me.ProgressBar1.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.ProgressBar1.Location = New System.Drawing.Point(3, 445)
        Me.ProgressBar1.Name = "ProgressBar1"
        Me.ProgressBar1.Size = New System.Drawing.Size(279, 17)
        Me.ProgressBar1.TabIndex = 92
        '
        'TimerChkWebPrint
        '
        Me.TimerChkWebPrint.Interval = 3000
        '
        'ContextMenuStrip1
        '
        Me.ContextMenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.显示界面ToolStripMenuItem, Me.隐藏ToolStripMenuItem, Me.退出ToolStripMenuItem})
        Me.ContextMenuStrip1.Name = "ContextMenuStrip1"
        Me.ContextMenuStrip1.Size = New System.Drawing.Size(125, 70)
        '
        '显示界面ToolStripMenuItem
        '
        Me.显示界面ToolStripMenuItem.Name = "显示界面ToolStripMenuItem"
        Me.显示界面ToolStripMenuItem.Size = New System.Drawing.Size(124, 22)
        Me.显示界面ToolStripMenuItem.Text = "显示界面"
        '
        '隐藏ToolStripMenuItem
        '
        Me.隐藏ToolStripMenuItem.Name = "隐藏ToolStripMenuItem"
        Me.隐藏ToolStripMenuItem.Size = New System.Drawing.Size(124, 22)
        Me.隐藏ToolStripMenuItem.Text = "隐藏"
        '
        '退出ToolStripMenuItem
        '
        Me.退出ToolStripMenuItem.Name = "退出ToolStripMenuItem"
        Me.退出ToolStripMenuItem.Size = New System.Drawing.Size(124, 22)
        Me.退出ToolStripMenuItem.Text = "退出"
        '
        'NotifyIcon1
        '
        Me.NotifyIcon1.ContextMenuStrip = Me.ContextMenuStrip1
        Me.NotifyIcon1.Icon = CType(resources.GetObject("NotifyIcon1.Icon"), System.Drawing.Icon)
        Me.NotifyIcon1.Text = "NotifyIcon1"
        Me.NotifyIcon1.Visible = True
        '
        'FormExtFuns
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(291, 466)
        Me.Controls.Add(Me.FlowLayoutPanel1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "FormExtFuns"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "外接功能"
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.FlowLayoutPanel1.ResumeLayout(False)
        Me.FlowLayoutPanel1.PerformLayout()
        Me.ContextMenuStrip1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents btnNewToken As System.Windows.Forms.Button
    Friend WithEvents btnCajon2 As System.Windows.Forms.Button
    Friend WithEvents 打印服务器ToolStripMenuItem As System.Windows.Forms.Button
    Friend WithEvents ButtonSyncPhoto As System.Windows.Forms.Button
    Friend WithEvents ToolStrip服务状态 As System.Windows.Forms.Label
    Friend WithEvents 自动启动打印服务器ToolStripMenuItem As System.Windows.Forms.CheckBox
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents btnCHN2 As System.Windows.Forms.Button
    Friend WithEvents btnES2 As System.Windows.Forms.Button
    Friend WithEvents FlowLayoutPanel1 As FlowLayoutPanel
    Friend WithEvents txtCFG As System.Windows.Forms.TextBox
    Friend WithEvents btnReprint As System.Windows.Forms.Button
    Friend WithEvents btnTest100 As System.Windows.Forms.Button
    Friend WithEvents Label信息 As System.Windows.Forms.Label
    Friend WithEvents ProgressBar1 As System.Windows.Forms.ProgressBar
    Friend WithEvents CheckBoxPDF As System.Windows.Forms.CheckBox
    Friend WithEvents btnTest101 As Button
    Friend WithEvents btnTest102 As Button
    Friend WithEvents txtLog As TextBox
    Friend WithEvents TimerChkWebPrint As Timer
    Friend WithEvents ContextMenuStrip1 As ContextMenuStrip
    Friend WithEvents NotifyIcon1 As NotifyIcon
    Friend WithEvents 显示界面ToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents 隐藏ToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents 退出ToolStripMenuItem As ToolStripMenuItem
End Class
