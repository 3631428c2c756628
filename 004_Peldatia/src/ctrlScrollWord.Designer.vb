<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ctrlScrollWord
  Inherits System.Windows.Forms.UserControl

  'UserControl 重写 Dispose，以清理组件列表。
  <System.Diagnostics.DebuggerNonUserCode()> _
  Protected Overrides Sub Dispose(ByVal disposing As Boolean)
    If disposing AndAlso components IsNot Nothing Then
      components.Dispose()
    End If
    MyBase.Dispose(disposing)
  End Sub

  'Windows 窗体设计器所必需的
  Private components As System.ComponentModel.IContainer

  '注意: 以下过程是 Windows 窗体设计器所必需的
  '可以使用 Windows 窗体设计器修改它。
  '不要使用代码编辑器修改它。
  <System.Diagnostics.DebuggerStepThrough()> _
  Private Sub InitializeComponent()
    Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ctrlScrollWord))
    Me.WordLb1 = New System.Windows.Forms.Label
    Me.SuspendLayout()
    '
    'WordLb1
    '
    Me.WordLb1.AutoSize = True
    Me.WordLb1.BackColor = System.Drawing.Color.Transparent
    Me.WordLb1.Cursor = System.Windows.Forms.Cursors.Hand
    Me.WordLb1.ForeColor = System.Drawing.Color.Black
    Me.WordLb1.Image = CType(resources.GetObject("WordLb1.Image"), System.Drawing.Image)
    Me.WordLb1.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
    Me.WordLb1.Location = New System.Drawing.Point(0, 2)
    Me.WordLb1.Name = "WordLb1"
    Me.WordLb1.Size = New System.Drawing.Size(0, 13)
    Me.WordLb1.TabIndex = 0
    Me.WordLb1.TextAlign = System.Drawing.ContentAlignment.MiddleRight
    '
    'ctrlScrollWord
    '
    Me.BackColor = System.Drawing.Color.Lavender
    Me.Controls.Add(Me.WordLb1)
    Me.Name = "ctrlScrollWord"
    Me.Size = New System.Drawing.Size(448, 20)
    Me.ResumeLayout(False)
    Me.PerformLayout()

  End Sub
  Friend WithEvents WordLb1 As System.Windows.Forms.Label

End Class
