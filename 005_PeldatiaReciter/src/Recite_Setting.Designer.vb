<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Recite_Setting
    Inherits System.Windows.Forms.Form

    'Form 重写 Dispose，以清理组件列表。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Windows 窗体设计器所必需的
    Private components As System.ComponentModel.IContainer

    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents cbEndWord As System.Windows.Forms.ComboBox
    Friend WithEvents cbBeginWord As System.Windows.Forms.ComboBox
    Friend WithEvents Radio2 As System.Windows.Forms.RadioButton
    Friend WithEvents Radio1 As System.Windows.Forms.RadioButton
    Friend WithEvents TrackBarSpeed As System.Windows.Forms.TrackBar
    Friend WithEvents cbFile As System.Windows.Forms.ComboBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents cbSortType As System.Windows.Forms.ComboBox
    Friend WithEvents cbSpeech As System.Windows.Forms.CheckBox
    Friend WithEvents lbInfo As System.Windows.Forms.Label
    '注意: 以下过程是 Windows 窗体设计器所必需的
    '可以使用 Windows 窗体设计器修改它。
    '不要使用代码编辑器修改它。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.cbSortType = New System.Windows.Forms.ComboBox
        Me.Label4 = New System.Windows.Forms.Label
        Me.lbInfo = New System.Windows.Forms.Label
        Me.cbFile = New System.Windows.Forms.ComboBox
        Me.cbEndWord = New System.Windows.Forms.ComboBox
        Me.Label7 = New System.Windows.Forms.Label
        Me.cbBeginWord = New System.Windows.Forms.ComboBox
        Me.Label6 = New System.Windows.Forms.Label
        Me.Label3 = New System.Windows.Forms.Label
        Me.GroupBox2 = New System.Windows.Forms.GroupBox
        Me.cbSpeech = New System.Windows.Forms.CheckBox
        Me.Radio2 = New System.Windows.Forms.RadioButton
        Me.Radio1 = New System.Windows.Forms.RadioButton
        Me.Label5 = New System.Windows.Forms.Label
        Me.Label1 = New System.Windows.Forms.Label
        Me.TrackBarSpeed = New System.Windows.Forms.TrackBar
        Me.btnOK = New System.Windows.Forms.Button
        Me.btnCancel = New System.Windows.Forms.Button
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        CType(Me.TrackBarSpeed, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.cbSortType)
        Me.GroupBox1.Controls.Add(Me.Label4)
        Me.GroupBox1.Controls.Add(Me.lbInfo)
        Me.GroupBox1.Controls.Add(Me.cbFile)
        Me.GroupBox1.Controls.Add(Me.cbEndWord)
        Me.GroupBox1.Controls.Add(Me.Label7)
        Me.GroupBox1.Controls.Add(Me.cbBeginWord)
        Me.GroupBox1.Controls.Add(Me.Label6)
        Me.GroupBox1.Controls.Add(Me.Label3)
        Me.GroupBox1.Location = New System.Drawing.Point(8, 8)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(408, 202)
        Me.GroupBox1.TabIndex = 0
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "词库设置"
        '
        'cbSortType
        '
        Me.cbSortType.Items.AddRange(New Object() {"添加时间", "字母顺序", "等级"})
        Me.cbSortType.Location = New System.Drawing.Point(88, 154)
        Me.cbSortType.MaxDropDownItems = 26
        Me.cbSortType.Name = "cbSortType"
        Me.cbSortType.Size = New System.Drawing.Size(136, 21)
        Me.cbSortType.TabIndex = 71
        '
        'Label4
        '
        Me.Label4.Location = New System.Drawing.Point(8, 157)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(86, 23)
        Me.Label4.TabIndex = 72
        Me.Label4.Text = "单词显示顺序:"
        '
        'lbInfo
        '
        Me.lbInfo.Location = New System.Drawing.Point(16, 58)
        Me.lbInfo.Name = "lbInfo"
        Me.lbInfo.Size = New System.Drawing.Size(368, 46)
        Me.lbInfo.TabIndex = 70
        '
        'cbFile
        '
        Me.cbFile.Items.AddRange(New Object() {"我的生词本", "我添加的单词", "我标记的单词", "历史记录", "浏览其他词库..."})
        Me.cbFile.Location = New System.Drawing.Point(88, 21)
        Me.cbFile.Name = "cbFile"
        Me.cbFile.Size = New System.Drawing.Size(296, 21)
        Me.cbFile.TabIndex = 68
        '
        'cbEndWord
        '
        Me.cbEndWord.Items.AddRange(New Object() {"A", "B", "C", "D", "E", "F", "G", "H", "I", "J", "K", "L", "M", "N", "O", "P", "Q", "R", "S", "T", "U", "V", "W", "X", "Y", "Z"})
        Me.cbEndWord.Location = New System.Drawing.Point(296, 116)
        Me.cbEndWord.MaxDropDownItems = 26
        Me.cbEndWord.Name = "cbEndWord"
        Me.cbEndWord.Size = New System.Drawing.Size(88, 21)
        Me.cbEndWord.TabIndex = 9
        '
        'Label7
        '
        Me.Label7.Location = New System.Drawing.Point(224, 116)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(72, 23)
        Me.Label7.TabIndex = 8
        Me.Label7.Text = "结束字母:"
        '
        'cbBeginWord
        '
        Me.cbBeginWord.Items.AddRange(New Object() {"A", "B", "C", "D", "E", "F", "G", "H", "I", "J", "K", "L", "M", "N", "O", "P", "Q", "R", "S", "T", "U", "V", "W", "X", "Y", "Z"})
        Me.cbBeginWord.Location = New System.Drawing.Point(88, 116)
        Me.cbBeginWord.MaxDropDownItems = 26
        Me.cbBeginWord.Name = "cbBeginWord"
        Me.cbBeginWord.Size = New System.Drawing.Size(88, 21)
        Me.cbBeginWord.TabIndex = 7
        '
        'Label6
        '
        Me.Label6.Location = New System.Drawing.Point(8, 116)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(64, 23)
        Me.Label6.TabIndex = 6
        Me.Label6.Text = "起始字母:"
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(8, 24)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(64, 23)
        Me.Label3.TabIndex = 2
        Me.Label3.Text = "复习内容:"
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.cbSpeech)
        Me.GroupBox2.Controls.Add(Me.Radio2)
        Me.GroupBox2.Controls.Add(Me.Radio1)
        Me.GroupBox2.Controls.Add(Me.Label5)
        Me.GroupBox2.Controls.Add(Me.Label1)
        Me.GroupBox2.Controls.Add(Me.TrackBarSpeed)
        Me.GroupBox2.Location = New System.Drawing.Point(8, 225)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(408, 120)
        Me.GroupBox2.TabIndex = 1
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "其他设置"
        '
        'cbSpeech
        '
        Me.cbSpeech.AutoSize = True
        Me.cbSpeech.Location = New System.Drawing.Point(11, 98)
        Me.cbSpeech.Name = "cbSpeech"
        Me.cbSpeech.Size = New System.Drawing.Size(134, 17)
        Me.cbSpeech.TabIndex = 8
        Me.cbSpeech.Text = "背诵单词时同步发音"
        Me.cbSpeech.UseVisualStyleBackColor = True
        '
        'Radio2
        '
        Me.Radio2.Location = New System.Drawing.Point(240, 28)
        Me.Radio2.Name = "Radio2"
        Me.Radio2.Size = New System.Drawing.Size(112, 24)
        Me.Radio2.TabIndex = 7
        Me.Radio2.Text = "测验模式"
        '
        'Radio1
        '
        Me.Radio1.Location = New System.Drawing.Point(120, 28)
        Me.Radio1.Name = "Radio1"
        Me.Radio1.Size = New System.Drawing.Size(96, 24)
        Me.Radio1.TabIndex = 6
        Me.Radio1.Text = "平滑滚动"
        '
        'Label5
        '
        Me.Label5.Location = New System.Drawing.Point(8, 28)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(104, 23)
        Me.Label5.TabIndex = 5
        Me.Label5.Text = "单词显示模式:"
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(8, 68)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(96, 23)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "单词滚动速度:"
        '
        'TrackBarSpeed
        '
        Me.TrackBarSpeed.AutoSize = False
        Me.TrackBarSpeed.LargeChange = 20
        Me.TrackBarSpeed.Location = New System.Drawing.Point(112, 68)
        Me.TrackBarSpeed.Maximum = 150
        Me.TrackBarSpeed.Name = "TrackBarSpeed"
        Me.TrackBarSpeed.Size = New System.Drawing.Size(232, 24)
        Me.TrackBarSpeed.SmallChange = 10
        Me.TrackBarSpeed.TabIndex = 0
        Me.TrackBarSpeed.TickStyle = System.Windows.Forms.TickStyle.None
        Me.TrackBarSpeed.Value = 100
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(205, 360)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(99, 26)
        Me.btnOK.TabIndex = 6
        Me.btnOK.Text = "确定"
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(322, 360)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(94, 26)
        Me.btnCancel.TabIndex = 7
        Me.btnCancel.Text = "取消"
        '
        'Recite_Setting
        '
        Me.AcceptButton = Me.btnOK
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(431, 398)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "Recite_Setting"
        Me.ShowInTaskbar = False
        Me.Text = "设置"
        Me.TopMost = True
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        CType(Me.TrackBarSpeed, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
End Class
