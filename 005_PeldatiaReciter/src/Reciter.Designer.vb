Partial Class Reciter
    Inherits Form

    Private WithEvents ScrollWord As ctrlScrollWord
    Private ScrollContainer As ToolStripControlHost
    Private Bar As ToolStrip
    Private popMenu As ContextMenuStrip
    Private PanelRight As Panel
    Private PanelLeft As Panel

    Private Sub InitializeComponent()
        Me.SuspendLayout()
        CreateBar() '创建工具栏
        Me.AutoScaleMode = AutoScaleMode.None
        Me.FormBorderStyle = FormBorderStyle.None
        Me.MinimumSize = New System.Drawing.Size(400, 24)
        Me.ShowInTaskbar = False
        Me.Text = FrResource.GetText("Reciter.Title")
        Me.TopMost = True
        Me.ResumeLayout(True)
    End Sub
End Class
