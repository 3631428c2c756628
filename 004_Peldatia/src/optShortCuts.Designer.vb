<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class optShortCuts
    Inherits System.Windows.Forms.UserControl

    Friend WithEvents CtrlTextBoxShortKey1 As Peldatia.ctrlTextBoxShortKey
    Friend WithEvents tbMin As Peldatia.ctrlTextBoxShortKey
    Friend WithEvents tbSpeak As Peldatia.ctrlTextBoxShortKey
    Friend WithEvents tbIntellinput As Peldatia.ctrlTextBoxShortKey
    Friend WithEvents tbMouseCap As Peldatia.ctrlTextBoxShortKey
    Friend WithEvents tbActiveMainFrm As Peldatia.ctrlTextBoxShortKey
    Friend WithEvents tbAddToStudyList As Peldatia.ctrlTextBoxShortKey
    Friend WithEvents Label1 As System.Windows.Forms.Label

    Private Sub InitializeComponent()
        Me.tbMouseCap = New Peldatia.ctrlTextBoxShortKey
        Me.tbMin = New Peldatia.ctrlTextBoxShortKey
        Me.tbSpeak = New Peldatia.ctrlTextBoxShortKey
        Me.tbIntellinput = New Peldatia.ctrlTextBoxShortKey
        Me.tbActiveMainFrm = New Peldatia.ctrlTextBoxShortKey
        Me.tbAddToStudyList = New Peldatia.ctrlTextBoxShortKey
        Me.Label1 = New System.Windows.Forms.Label
        Me.SuspendLayout()
        '
        'tbMouseCap
        '
        Me.tbMouseCap.LabelTXT = FrResource.GetText("Config.ShortCut.Mouse")
        Me.tbMouseCap.Location = New System.Drawing.Point(3, 3)
        Me.tbMouseCap.Name = "tbMouseCap"
        Me.tbMouseCap.Size = New System.Drawing.Size(176, 48)
        '
        'tbMin
        '
        Me.tbMin.LabelTXT = FrResource.GetText("Config.ShortCut.Min")
        Me.tbMin.Location = New System.Drawing.Point(195, 3)
        Me.tbMin.Size = New System.Drawing.Size(160, 48)
        '
        'tbSpeak
        '
        Me.tbSpeak.LabelTXT = FrResource.GetText("Config.ShortCut.Speak")
        Me.tbSpeak.Location = New System.Drawing.Point(3, 107)
        Me.tbSpeak.Size = New System.Drawing.Size(176, 48)
        '
        'tbIntellinput
        '
        Me.tbIntellinput.LabelTXT = FrResource.GetText("Config.ShortCut.Intellinput")
        Me.tbIntellinput.Location = New System.Drawing.Point(3, 51)
        Me.tbIntellinput.Size = New System.Drawing.Size(176, 48)
        '
        'tbActiveMainFrm
        '
        Me.tbActiveMainFrm.LabelTXT = FrResource.GetText("Config.ShortCut.Active")
        Me.tbActiveMainFrm.Location = New System.Drawing.Point(195, 51)
        Me.tbActiveMainFrm.Size = New System.Drawing.Size(160, 48)
        '
        'tbAddToStudyList
        '
        Me.tbAddToStudyList.LabelTXT = FrResource.GetText("Config.ShortCut.AddStudy")
        Me.tbAddToStudyList.Location = New System.Drawing.Point(195, 107)
        Me.tbAddToStudyList.Size = New System.Drawing.Size(160, 48)
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(3, 171)
        Me.Label1.Size = New System.Drawing.Size(360, 64)
        Me.Label1.Text = FrResource.GetText("Config.ShortCut.Tips")
        '
        'optShortCuts
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.tbMouseCap)
        Me.Controls.Add(Me.tbMin)
        Me.Controls.Add(Me.tbIntellinput)
        Me.Controls.Add(Me.tbActiveMainFrm)
        Me.Controls.Add(Me.tbSpeak)
        Me.Controls.Add(Me.tbAddToStudyList)
        Me.Controls.Add(Me.Label1)
        Me.Size = New System.Drawing.Size(400, 296)
        Me.ResumeLayout(False)

    End Sub
End Class
