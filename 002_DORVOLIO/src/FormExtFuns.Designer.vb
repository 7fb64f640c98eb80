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
        Me.btnDebugMode = New System.Windows.Forms.Button()
        Me.btnCajon2 = New System.Windows.Forms.Button()
        Me.Button打印服务器 = New System.Windows.Forms.Button()
        Me.ButtonPDF文件夹 = New System.Windows.Forms.Button()
        Me.Label服务状态 = New System.Windows.Forms.Label()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.CheckBox自动启动打印服务器 = New System.Windows.Forms.CheckBox()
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
        'btnDebugMode
        '
        Me.btnDebugMode.BackColor = System.Drawing.Color.White
        Me.btnDebugMode.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnDebugMode.Font = New System.Drawing.Font("Arial", 9.0!)
        Me.btnDebugMode.ForeColor = System.Drawing.Color.Black
        Me.btnDebugMode.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.btnDebugMode.Location = New System.Drawing.Point(6, 150)
        Me.btnDebugMode.Margin = New System.Windows.Forms.Padding(6)
        Me.btnDebugMode.Name = "btnDebugMode"
        Me.btnDebugMode.Size = New System.Drawing.Size(60, 60)
        Me.btnDebugMode.TabIndex = 10
        Me.btnDebugMode.Tag = "Cajon"
        Me.btnDebugMode.Text = "新TOKEN"
        Me.btnDebugMode.UseVisualStyleBackColor = False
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
        'Button打印服务器
        '
        Me.Button打印服务器.BackColor = System.Drawing.Color.White
        Me.Button打印服务器.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.Button打印服务器.Font = New System.Drawing.Font("Arial", 10.0!)
        Me.Button打印服务器.ForeColor = System.Drawing.Color.Black
        Me.Button打印服务器.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.Button打印服务器.Location = New System.Drawing.Point(6, 6)
        Me.Button打印服务器.Margin = New System.Windows.Forms.Padding(6)
        Me.Button打印服务器.Name = "Button打印服务器"
        Me.Button打印服务器.Size = New System.Drawing.Size(60, 60)
        Me.Button打印服务器.TabIndex = 80
        Me.Button打印服务器.Tag = "Cajon"
        Me.Button打印服务器.Text = "打印服务器"
        Me.Button打印服务器.UseVisualStyleBackColor = False
        '
        'ButtonPDF文件夹
        '
        Me.ButtonPDF文件夹.BackColor = System.Drawing.Color.White
        Me.ButtonPDF文件夹.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.ButtonPDF文件夹.Font = New System.Drawing.Font("Arial", 9.0!)
        Me.ButtonPDF文件夹.ForeColor = System.Drawing.Color.Black
        Me.ButtonPDF文件夹.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.ButtonPDF文件夹.Location = New System.Drawing.Point(78, 78)
        Me.ButtonPDF文件夹.Margin = New System.Windows.Forms.Padding(6)
        Me.ButtonPDF文件夹.Name = "ButtonPDF文件夹"
        Me.ButtonPDF文件夹.Size = New System.Drawing.Size(60, 60)
        Me.ButtonPDF文件夹.TabIndex = 79
        Me.ButtonPDF文件夹.Tag = "Cajon"
        Me.ButtonPDF文件夹.Text = "PDF"
        Me.ButtonPDF文件夹.UseVisualStyleBackColor = False
        '
        'Label服务状态
        '
        Me.Label服务状态.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.Label服务状态.Location = New System.Drawing.Point(6, 0)
        Me.Label服务状态.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
        Me.Label服务状态.Name = "Label服务状态"
        Me.Label服务状态.Padding = New System.Windows.Forms.Padding(2)
        Me.Label服务状态.Size = New System.Drawing.Size(119, 31)
        Me.Label服务状态.TabIndex = 82
        Me.Label服务状态.Text = "状态"
        Me.Label服务状态.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.Color.White
        Me.Panel1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Panel1.Controls.Add(Me.CheckBox自动启动打印服务器)
        Me.Panel1.Controls.Add(Me.Label服务状态)
        Me.Panel1.Controls.Add(Me.CheckBoxPDF)
        Me.Panel1.Location = New System.Drawing.Point(150, 6)
        Me.Panel1.Margin = New System.Windows.Forms.Padding(6)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(132, 60)
        Me.Panel1.TabIndex = 87
        '
        'CheckBox自动启动打印服务器
        '
        Me.CheckBox自动启动打印服务器.AutoSize = True
        Me.CheckBox自动启动打印服务器.Checked = Global.DORVOLIO.My.MySettings.Default.AutoStartPrintServer
        Me.CheckBox自动启动打印服务器.DataBindings.Add(New System.Windows.Forms.Binding("Checked", Global.DORVOLIO.My.MySettings.Default, "AutoStartPrintServer", True, System.Windows.Forms.DataSourceUpdateMode.OnPropertyChanged))
        Me.CheckBox自动启动打印服务器.Font = New System.Drawing.Font("Arial", 9.0!)
        Me.CheckBox自动启动打印服务器.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.CheckBox自动启动打印服务器.Location = New System.Drawing.Point(61, 36)
        Me.CheckBox自动启动打印服务器.Margin = New System.Windows.Forms.Padding(6)
        Me.CheckBox自动启动打印服务器.Name = "CheckBox自动启动打印服务器"
        Me.CheckBox自动启动打印服务器.Padding = New System.Windows.Forms.Padding(12, 2, 2, 2)
        Me.CheckBox自动启动打印服务器.Size = New System.Drawing.Size(64, 23)
        Me.CheckBox自动启动打印服务器.TabIndex = 81
        Me.CheckBox自动启动打印服务器.Text = "Auto"
        Me.CheckBox自动启动打印服务器.UseVisualStyleBackColor = True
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
        Me.FlowLayoutPanel1.Controls.Add(Me.Button打印服务器)
        Me.FlowLayoutPanel1.Controls.Add(Me.btnReprint)
        Me.FlowLayoutPanel1.Controls.Add(Me.Panel1)
        Me.FlowLayoutPanel1.Controls.Add(Me.btnCajon2)
        Me.FlowLayoutPanel1.Controls.Add(Me.ButtonPDF文件夹)
        Me.FlowLayoutPanel1.Controls.Add(Me.btnCHN2)
        Me.FlowLayoutPanel1.Controls.Add(Me.btnES2)
        Me.FlowLayoutPanel1.Controls.Add(Me.btnDebugMode)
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

    Friend WithEvents btnDebugMode As System.Windows.Forms.Button
    Friend WithEvents btnCajon2 As System.Windows.Forms.Button
    Friend WithEvents Button打印服务器 As System.Windows.Forms.Button
    Friend WithEvents ButtonPDF文件夹 As System.Windows.Forms.Button
    Friend WithEvents Label服务状态 As System.Windows.Forms.Label
    Friend WithEvents CheckBox自动启动打印服务器 As System.Windows.Forms.CheckBox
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
