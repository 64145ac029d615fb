<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Me.ProgressBar1 = New System.Windows.Forms.ProgressBar()
        Me.YGroupBox1 = New WindowsControlLibrary.MyControls.YGroupBox()
        Me.YnButtonCancel = New WindowsControlLibrary.MyControls.YNButton()
        Me.RichTextBox1 = New System.Windows.Forms.RichTextBox()
        Me.YnButtonOK = New WindowsControlLibrary.MyControls.YNButton()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.TextBoxUserAccount = New System.Windows.Forms.TextBox()
        Me.UserControlDateTimePicker1 = New WindowsControlLibrary.UserControlDateTimePicker()
        Me.UserControlDatabase1 = New WindowsControlLibrary.UserControlDatabase()
        Me.YGroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'ProgressBar1
        '
        Me.ProgressBar1.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.ProgressBar1.Location = New System.Drawing.Point(0, 421)
        Me.ProgressBar1.Name = "ProgressBar1"
        Me.ProgressBar1.Size = New System.Drawing.Size(695, 23)
        Me.ProgressBar1.TabIndex = 4
        '
        'YGroupBox1
        '
        Me.YGroupBox1.BackColor = System.Drawing.Color.Transparent
        Me.YGroupBox1.Controls.Add(Me.UserControlDatabase1)
        Me.YGroupBox1.Controls.Add(Me.YnButtonCancel)
        Me.YGroupBox1.Controls.Add(Me.RichTextBox1)
        Me.YGroupBox1.Controls.Add(Me.YnButtonOK)
        Me.YGroupBox1.Controls.Add(Me.Label1)
        Me.YGroupBox1.Controls.Add(Me.TextBoxUserAccount)
        Me.YGroupBox1.Controls.Add(Me.UserControlDateTimePicker1)
        Me.YGroupBox1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.YGroupBox1.ForeColor = System.Drawing.Color.Black
        Me.YGroupBox1.Location = New System.Drawing.Point(0, 0)
        Me.YGroupBox1.Margin = New System.Windows.Forms.Padding(0, 3, 0, 0)
        Me.YGroupBox1.Name = "YGroupBox1"
        Me.YGroupBox1.Padding = New System.Windows.Forms.Padding(0, 6, 0, 3)
        Me.YGroupBox1.Size = New System.Drawing.Size(695, 421)
        Me.YGroupBox1.TabIndex = 8
        Me.YGroupBox1.TabStop = False
        Me.YGroupBox1.Text = "操作"
        '
        'YnButtonCancel
        '
        Me.YnButtonCancel.BackColor = System.Drawing.Color.Transparent
        Me.YnButtonCancel.BackgroundImage = CType(resources.GetObject("YnButtonCancel.BackgroundImage"), System.Drawing.Image)
        Me.YnButtonCancel.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.YnButtonCancel.FlatAppearance.BorderSize = 0
        Me.YnButtonCancel.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.YnButtonCancel.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent
        Me.YnButtonCancel.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.YnButtonCancel.ForeColor = System.Drawing.Color.Black
        Me.YnButtonCancel.Location = New System.Drawing.Point(468, 94)
        Me.YnButtonCancel.Name = "YnButtonCancel"
        Me.YnButtonCancel.Size = New System.Drawing.Size(75, 23)
        Me.YnButtonCancel.TabIndex = 8
        Me.YnButtonCancel.Text = "取消"
        Me.YnButtonCancel.UseVisualStyleBackColor = False
        '
        'RichTextBox1
        '
        Me.RichTextBox1.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.RichTextBox1.Location = New System.Drawing.Point(0, 151)
        Me.RichTextBox1.Name = "RichTextBox1"
        Me.RichTextBox1.Size = New System.Drawing.Size(695, 267)
        Me.RichTextBox1.TabIndex = 1
        Me.RichTextBox1.Text = ""
        '
        'YnButtonOK
        '
        Me.YnButtonOK.BackColor = System.Drawing.Color.Transparent
        Me.YnButtonOK.BackgroundImage = CType(resources.GetObject("YnButtonOK.BackgroundImage"), System.Drawing.Image)
        Me.YnButtonOK.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.YnButtonOK.FlatAppearance.BorderSize = 0
        Me.YnButtonOK.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.YnButtonOK.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent
        Me.YnButtonOK.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.YnButtonOK.ForeColor = System.Drawing.Color.Black
        Me.YnButtonOK.Location = New System.Drawing.Point(387, 94)
        Me.YnButtonOK.Name = "YnButtonOK"
        Me.YnButtonOK.Size = New System.Drawing.Size(75, 23)
        Me.YnButtonOK.TabIndex = 7
        Me.YnButtonOK.Text = "确定"
        Me.YnButtonOK.UseVisualStyleBackColor = False
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(222, 99)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(53, 12)
        Me.Label1.TabIndex = 5
        Me.Label1.Text = "账号名称"
        '
        'TextBoxUserAccount
        '
        Me.TextBoxUserAccount.Location = New System.Drawing.Point(281, 96)
        Me.TextBoxUserAccount.Name = "TextBoxUserAccount"
        Me.TextBoxUserAccount.Size = New System.Drawing.Size(100, 21)
        Me.TextBoxUserAccount.TabIndex = 6
        '
        'UserControlDateTimePicker1
        '
        Me.UserControlDateTimePicker1.EndTime = New Date(2017, 5, 4, 23, 59, 59, 0)
        Me.UserControlDateTimePicker1.EndTimeString = "到2017年05月04日23时59分结束"
        Me.UserControlDateTimePicker1.Location = New System.Drawing.Point(220, 30)
        Me.UserControlDateTimePicker1.Margin = New System.Windows.Forms.Padding(1)
        Me.UserControlDateTimePicker1.Name = "UserControlDateTimePicker1"
        Me.UserControlDateTimePicker1.ReportTotalString = "报表时间为：2017年05月04日，报表数据从2017年05月04日00时00分开始到2017年05月04日23时59分结束"
        Me.UserControlDateTimePicker1.Size = New System.Drawing.Size(475, 27)
        Me.UserControlDateTimePicker1.StartTime = New Date(2017, 5, 4, 0, 0, 1, 0)
        Me.UserControlDateTimePicker1.StartTimeString = "从2017年05月04日00时00分开始"
        Me.UserControlDateTimePicker1.TabIndex = 0
        '
        'UserControlDatabase1
        '
        Me.UserControlDatabase1.DBAddr = "127.0.0.1"
        Me.UserControlDatabase1.DBPass = "sa"
        Me.UserControlDatabase1.DBPort = 4133
        Me.UserControlDatabase1.DBUsername = "sa"
        Me.UserControlDatabase1.Location = New System.Drawing.Point(3, 15)
        Me.UserControlDatabase1.Name = "UserControlDatabase1"
        Me.UserControlDatabase1.Size = New System.Drawing.Size(210, 130)
        Me.UserControlDatabase1.TabIndex = 9
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(695, 444)
        Me.Controls.Add(Me.YGroupBox1)
        Me.Controls.Add(Me.ProgressBar1)
        Me.Name = "Form1"
        Me.Text = "Form1"
        Me.YGroupBox1.ResumeLayout(False)
        Me.YGroupBox1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents UserControlDateTimePicker1 As WindowsControlLibrary.UserControlDateTimePicker
    Friend WithEvents RichTextBox1 As System.Windows.Forms.RichTextBox
    Friend WithEvents ProgressBar1 As System.Windows.Forms.ProgressBar
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents TextBoxUserAccount As System.Windows.Forms.TextBox
    Friend WithEvents YGroupBox1 As WindowsControlLibrary.MyControls.YGroupBox
    Friend WithEvents YnButtonCancel As WindowsControlLibrary.MyControls.YNButton
    Friend WithEvents YnButtonOK As WindowsControlLibrary.MyControls.YNButton
    Friend WithEvents UserControlDatabase1 As WindowsControlLibrary.UserControlDatabase
End Class
