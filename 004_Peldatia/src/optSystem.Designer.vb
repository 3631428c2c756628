Partial Class optSystem
    Inherits System.Windows.Forms.UserControl

    Friend WithEvents cbRunMin As System.Windows.Forms.CheckBox
    Friend WithEvents tbTipFile As System.Windows.Forms.TextBox
    Friend WithEvents Button3 As System.Windows.Forms.Button
    Friend WithEvents cbTooltip As System.Windows.Forms.CheckBox
    Friend WithEvents gb1 As System.Windows.Forms.GroupBox
    Friend WithEvents gb2 As System.Windows.Forms.GroupBox
    Friend WithEvents cbCssColor As System.Windows.Forms.ComboBox
    Friend lbCssColor As System.Windows.Forms.Label
    Friend WithEvents cbLanguage As System.Windows.Forms.ComboBox
    Friend WithEvents lbLang As System.Windows.Forms.Label
    Friend WithEvents rbQodCus As System.Windows.Forms.RadioButton
    Friend WithEvents rbQodOnline As System.Windows.Forms.RadioButton
    Friend WithEvents cbOnlineContent As System.Windows.Forms.CheckBox
    Friend WithEvents cbCloseIsMin As System.Windows.Forms.CheckBox
    Friend WithEvents cbRunAtWindowsStart As System.Windows.Forms.CheckBox
    Private Sub InitializeComponent()
        Me.cbRunMin = New System.Windows.Forms.CheckBox()
        Me.tbTipFile = New System.Windows.Forms.TextBox()
        Me.Button3 = New System.Windows.Forms.Button()
        Me.cbTooltip = New System.Windows.Forms.CheckBox()
        Me.cbLanguage = New System.Windows.Forms.ComboBox()
        Me.lbLang = New System.Windows.Forms.Label()
        Me.gb1 = New System.Windows.Forms.GroupBox()
        Me.lbCssColor = New System.Windows.Forms.Label()
        Me.cbCssColor = New System.Windows.Forms.ComboBox()
        Me.gb2 = New System.Windows.Forms.GroupBox()
        Me.rbQodCus = New System.Windows.Forms.RadioButton()
        Me.rbQodOnline = New System.Windows.Forms.RadioButton()
        Me.cbOnlineContent = New System.Windows.Forms.CheckBox()
        Me.cbCloseIsMin = New System.Windows.Forms.CheckBox()
        Me.cbRunAtWindowsStart = New System.Windows.Forms.CheckBox()
        Me.gb1.SuspendLayout()
        Me.gb2.SuspendLayout()
        Me.SuspendLayout()
        '
        'cbRunAtWindowsStart
        '
        Me.cbRunAtWindowsStart.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.cbRunAtWindowsStart.Location = New System.Drawing.Point(6, 19)
        Me.cbRunAtWindowsStart.Size = New System.Drawing.Size(378, 22)
        Me.cbRunAtWindowsStart.Text = FrResource.GetText("Config.System.cbRunAtStart")
        '
        'cbCloseIsMin
        '
        Me.cbCloseIsMin.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.cbCloseIsMin.Location = New System.Drawing.Point(6, 40)
        Me.cbCloseIsMin.Size = New System.Drawing.Size(378, 22)
        Me.cbCloseIsMin.Text = FrResource.GetText("Config.System.cbCloseIsMin")
        '
        'cbRunMin
        '
        Me.cbRunMin.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.cbRunMin.Location = New System.Drawing.Point(6, 80)
        Me.cbRunMin.Size = New System.Drawing.Size(378, 22)
        Me.cbRunMin.Text = FrResource.GetText("Config.System.cbRunMin")
        '
        'tbTipFile
        '
        Me.tbTipFile.Location = New System.Drawing.Point(26, 96)
        Me.tbTipFile.Size = New System.Drawing.Size(266, 20)
        '
        'Button3
        '
        Me.Button3.Location = New System.Drawing.Point(298, 94)
        Me.Button3.Size = New System.Drawing.Size(86, 24)
        Me.Button3.Text = FrResource.GetText("Config.System.btnBrowser")
        '
        'cbTooltip
        '
        Me.cbTooltip.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.cbTooltip.Location = New System.Drawing.Point(6, 60)
        Me.cbTooltip.Size = New System.Drawing.Size(378, 22)
        Me.cbTooltip.Text = FrResource.GetText("Config.System.cbTootip")
        '
        'cbLanguage
        '
        Me.cbLanguage.FormattingEnabled = true
        Me.cbLanguage.Location = New System.Drawing.Point(179, 140)
        Me.cbLanguage.Size = New System.Drawing.Size(205, 21)
        '
        'lbLang
        '
        Me.lbLang.AutoSize = true
        Me.lbLang.Location = New System.Drawing.Point(3, 146)
        Me.lbLang.Size = New System.Drawing.Size(0, 13)
        Me.lbLang.Text = FrResource.GetText("Config.System.Language")
        '
        'lbCssColor
        '
        Me.lbCssColor.AutoSize = true
        Me.lbCssColor.Location = New System.Drawing.Point(3, 116)
        Me.lbCssColor.Size = New System.Drawing.Size(31, 13)
        Me.lbCssColor.Text = FrResource.GetText("Config.System.lbCss")
        '
        'cbCssColor
        '
        Me.cbCssColor.Location = New System.Drawing.Point(179, 112)
        Me.cbCssColor.Size = New System.Drawing.Size(205, 21)
        Me.cbCssColor.DisplayMember = "StyleName"
        '
        'gb1
        '
        Me.gb1.Controls.Add(Me.cbRunMin)
        Me.gb1.Controls.Add(Me.cbTooltip)
        Me.gb1.Controls.Add(Me.cbCloseIsMin)
        Me.gb1.Controls.Add(Me.lbLang)
        Me.gb1.Controls.Add(Me.cbLanguage)
        Me.gb1.Controls.Add(Me.lbCssColor)
        Me.gb1.Controls.Add(Me.cbCssColor)
        Me.gb1.Controls.Add(Me.cbRunAtWindowsStart)
        Me.gb1.Location = New System.Drawing.Point(3, 2)
        Me.gb1.Size = New System.Drawing.Size(464, 170)
        Me.gb1.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.gb1.Text = FrResource.GetText("Config.System.gb1")
        '
        'gb2
        '
        Me.gb2.Controls.Add(Me.rbQodCus)
        Me.gb2.Controls.Add(Me.rbQodOnline)
        Me.gb2.Controls.Add(Me.cbOnlineContent)
        Me.gb2.Controls.Add(Me.tbTipFile)
        Me.gb2.Controls.Add(Me.Button3)
        Me.gb2.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.gb2.Location = New System.Drawing.Point(3, 180)
        Me.gb2.Size = New System.Drawing.Size(464, 125)
        Me.gb2.Text = FrResource.GetText("Config.System.Bienvenu")
        '
        'rbQodCus
        '
        Me.rbQodCus.AutoSize = true
        Me.rbQodCus.Location = New System.Drawing.Point(6, 70)
        Me.rbQodCus.Size = New System.Drawing.Size(90, 17)
        Me.rbQodCus.Text = FrResource.GetText("Config.System.rbQodCus")
        '
        'rbQodOnline
        '
        Me.rbQodOnline.AutoSize = true
        Me.rbQodOnline.Location = New System.Drawing.Point(6, 47)
        Me.rbQodOnline.Text = FrResource.GetText("Config.System.rbQodOnline")
        '
        'cbOnlineContent
        '
        Me.cbOnlineContent.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.cbOnlineContent.Location = New System.Drawing.Point(6, 19)
        Me.cbOnlineContent.Size = New System.Drawing.Size(378, 22)
        Me.cbOnlineContent.Text = FrResource.GetText("Config.System.cbShowNews")
        '
        'optSystem
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6!, 13!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(510, 320)
        Me.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right)),System.Windows.Forms.AnchorStyles)
        Me.Controls.Add(Me.gb1)
        Me.Controls.Add(Me.gb2)

        Me.gb1.ResumeLayout(false)
        Me.gb1.PerformLayout()
        Me.gb2.ResumeLayout(false)
        Me.gb2.PerformLayout()
        Me.ResumeLayout(false)
    End Sub
End class
