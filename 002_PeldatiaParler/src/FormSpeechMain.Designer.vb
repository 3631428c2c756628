Partial Class FormSpeechMain
    Inherits System.Windows.Forms.Form

    Friend WithEvents StatusBar1 As System.Windows.Forms.StatusBar
    Friend WithEvents tbContent As System.Windows.Forms.TextBox
    Friend WithEvents SplitContainer1 As System.Windows.Forms.SplitContainer
    Friend WithEvents tbTrans As System.Windows.Forms.TextBox
    Friend WithEvents comboSpeech As System.Windows.Forms.ToolStripComboBox
    Friend WithEvents comboLanguage As System.Windows.Forms.ToolStripComboBox
    Friend btnPause As System.Windows.Forms.ToolStripButton
    Friend btnSpeak As System.Windows.Forms.ToolStripButton
    Friend btnStop As System.Windows.Forms.ToolStripButton
    Friend WithEvents trackSpeed As System.Windows.Forms.TrackBar
    Friend WithEvents trackVol As System.Windows.Forms.TrackBar

    Private Sub InitializeComponent()
        Me.StatusBar1 = New System.Windows.Forms.StatusBar
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer
        Me.tbContent = New System.Windows.Forms.TextBox
        Me.tbTrans = New System.Windows.Forms.TextBox
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        Me.SuspendLayout()

        '
        'SplitContainer1
        '
        Me.SplitContainer1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer1.Orientation = System.Windows.Forms.Orientation.Horizontal
        Me.SplitContainer1.Panel1.Controls.Add(Me.tbContent)
        Me.SplitContainer1.SplitterDistance = 200
        Me.SplitContainer1.TabIndex = 3
        '
        'tbContent
        '
        Me.tbContent.ImeMode = System.Windows.Forms.ImeMode.Hangul
        Me.tbContent.Dock = DockStyle.Fill
        Me.tbContent.Multiline = True
        Me.tbContent.HideSelection = False
        Me.tbContent.ScrollBars = ScrollBars.Vertical
        '
        'tbTrans
        '
        tbTrans.Dock = DockStyle.Fill
        tbTrans.Multiline = True
        tbTrans.ScrollBars = ScrollBars.Vertical
        tbTrans.ReadOnly = True

        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.Controls.Add(Me.SplitContainer1)
        Me.Controls.Add(Me.StatusBar1)

        Me.CreateBar()

        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel1.PerformLayout()
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        Me.SplitContainer1.Panel2.PerformLayout()
        Me.SplitContainer1.ResumeLayout(False)
        Me.KeyPreview = True

        Icon = FrResource.GetIcon("Peldatia.Parler.ico")
        Me.Text = FrResource.GetText("Parler.Title")
        Me.StartPosition = FormStartPosition.Manual
        Me.ResumeLayout(False)

    End Sub

End Class
