''' <summary>
''' Shows an error text; Send reports it with the user's e-mail through SystemCtrl.SendWebReport.
''' </summary>
Public Class frmErrorReporter
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The text that is sent, kept apart from the read-only box that shows it.
    ''' </summary>
    Private message As String
    Friend tbEmail As New TextBox
    Friend WithEvents btnSend As New Button

    Public Sub New(ByVal message As String)
        Me.message = message
        Text = "错误报告"
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(460, 260)
        Dim tbMessage As New TextBox With {.Location = New Point(12, 12), .Size = New Size(436, 170), .Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Vertical, .Text = message}
        Dim lbEmail As New Label With {.Location = New Point(12, 194), .Size = New Size(60, 20), .Text = "Email："}
        tbEmail.Location = New Point(76, 192)
        tbEmail.Size = New Size(372, 20)
        btnSend.Text = "发送"
        btnSend.Location = New Point(292, 225)
        Dim btnClose As New Button With {.Text = "关闭", .Location = New Point(373, 225), .DialogResult = DialogResult.Cancel}
        CancelButton = btnClose
        Controls.AddRange(New Control() {tbMessage, lbEmail, tbEmail, btnSend, btnClose})
    End Sub

    ''' <summary>
    ''' Closes with OK only when the report is sent. On failure the dialog stays open so the user
    ''' can retry. The e-mail text is passed as typed and may be empty.
    ''' </summary>
    Private Sub btnSend_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSend.Click
        If SystemCtrl.SendWebReport(message, tbEmail.Text) Then
            DialogResult = DialogResult.OK
        Else
            MsgBox("发送失败，请稍后再试。", MsgBoxStyle.Exclamation, Text)
        End If
    End Sub
End Class
