Partial Class ctrlTextBoxShortKey
  Inherits System.Windows.Forms.UserControl

  'UserControl 重写 Dispose，以清理组件列表。
  Protected Overrides Sub Dispose(ByVal disposing As Boolean)
    MyBase.Dispose(disposing)
  End Sub

  '注意: 以下过程是 Windows 窗体设计器所必需的
  '可以使用 Windows 窗体设计器修改它。
  '不要使用代码编辑器修改它。
  Private Sub InitializeComponent()
    Me.TextBox1 = New System.Windows.Forms.TextBox
    Me.label = New System.Windows.Forms.Label
    Me.SuspendLayout()
    '
    'TextBox1
    '
    Me.TextBox1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                                Or System.Windows.Forms.AnchorStyles.Left) _
                                Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.TextBox1.BackColor = System.Drawing.Color.White
    Me.TextBox1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
    Me.TextBox1.Location = New System.Drawing.Point(0, 24)
    Me.TextBox1.Name = "TextBox1"
    Me.TextBox1.ReadOnly = True
    Me.TextBox1.Size = New System.Drawing.Size(216, 20)
    Me.TextBox1.TabIndex = 1
    '
    'label
    '
    Me.label.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                                Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.label.BackColor = System.Drawing.Color.Transparent
    Me.label.Location = New System.Drawing.Point(0, 8)
    Me.label.Name = "label"
    Me.label.Size = New System.Drawing.Size(200, 16)
    Me.label.TabIndex = 0
    '
    'ctrlTextBoxShortKey
    '
    Me.Controls.Add(Me.label)
    Me.Controls.Add(Me.TextBox1)
    Me.Name = "ctrlTextBoxShortKey"
    Me.Size = New System.Drawing.Size(216, 48)
    Me.ResumeLayout(False)
    Me.PerformLayout()

  End Sub
  Friend WithEvents TextBox1 As System.Windows.Forms.TextBox
  Friend WithEvents label As System.Windows.Forms.Label

End Class
