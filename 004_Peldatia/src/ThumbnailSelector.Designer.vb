<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ThumbnailSelector
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.listView = New System.Windows.Forms.ListView
        Me.thumbnailList = New System.Windows.Forms.ImageList(Me.components)
        Me.btnCancel = New System.Windows.Forms.Button
        Me.btnOk = New System.Windows.Forms.Button
        Me.btnReport = New System.Windows.Forms.Button
        Me.btnDisable = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'listView
        '
        Me.listView.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.listView.LargeImageList = Me.thumbnailList
        Me.listView.Location = New System.Drawing.Point(12, 12)
        Me.listView.Name = "listView"
        Me.listView.Size = New System.Drawing.Size(631, 305)
        Me.listView.TabIndex = 3
        Me.listView.UseCompatibleStateImageBehavior = False
        '
        'thumbnailList
        '
        Me.thumbnailList.ColorDepth = System.Windows.Forms.ColorDepth.Depth32Bit
        Me.thumbnailList.ImageSize = New System.Drawing.Size(150, 150)
        Me.thumbnailList.TransparentColor = System.Drawing.Color.Transparent
        '
        'btnCancel
        '
        Me.btnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(568, 323)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.TabIndex = 5
        Me.btnCancel.Text = "取消"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'btnOk
        '
        Me.btnOk.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnOk.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnOk.Location = New System.Drawing.Point(456, 323)
        Me.btnOk.Name = "btnOk"
        Me.btnOk.Size = New System.Drawing.Size(106, 23)
        Me.btnOk.TabIndex = 4
        Me.btnOk.Text = "使用该图片"
        Me.btnOk.UseVisualStyleBackColor = True
        '
        'btnReport
        '
        Me.btnReport.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnReport.DialogResult = System.Windows.Forms.DialogResult.No
        Me.btnReport.Location = New System.Drawing.Point(12, 323)
        Me.btnReport.Name = "btnReport"
        Me.btnReport.Size = New System.Drawing.Size(106, 23)
        Me.btnReport.TabIndex = 6
        Me.btnReport.Text = "反馈错误图片"
        Me.btnReport.UseVisualStyleBackColor = True
        '
        'btnDisable
        '
        Me.btnDisable.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnDisable.Location = New System.Drawing.Point(124, 323)
        Me.btnDisable.Name = "btnDisable"
        Me.btnDisable.Size = New System.Drawing.Size(106, 23)
        Me.btnDisable.TabIndex = 7
        Me.btnDisable.Text = "禁用图片词典"
        Me.btnDisable.UseVisualStyleBackColor = True
        '
        'ThumbnailSelector
        '
        Me.AcceptButton = Me.btnOk
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(655, 350)
        Me.Controls.Add(Me.btnDisable)
        Me.Controls.Add(Me.btnReport)
        Me.Controls.Add(Me.listView)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOk)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "ThumbnailSelector"
        Me.ShowIcon = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "选择其他图片"
        Me.ResumeLayout(False)

    End Sub
    Private WithEvents listView As System.Windows.Forms.ListView
    Private WithEvents thumbnailList As System.Windows.Forms.ImageList
    Private WithEvents btnCancel As System.Windows.Forms.Button
    Private WithEvents btnOk As System.Windows.Forms.Button

    Private WithEvents btnReport As System.Windows.Forms.Button

    Private WithEvents btnDisable As System.Windows.Forms.Button
End Class
