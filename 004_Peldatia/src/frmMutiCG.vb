''' <summary>
''' Lets the user pick one of the conjugations of a word. The list holds pairs: category, then
''' original form. selectedIdx is the chosen pair, 0 when the dialog is closed.
''' </summary>
Public Class frmMutiCG
    Inherits System.Windows.Forms.Form

    Public selectedIdx As Integer
    Friend WithEvents lbChoices As New ListBox

    Public Sub New(ByVal ls As List(Of String))
        Text = "请选择"
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(300, 200)
        lbChoices.Dock = DockStyle.Fill
        For i As Integer = 0 To ls.Count - 2 Step 2
            lbChoices.Items.Add(ls(i + 1) & " （" & ls(i) & "）")
        Next
        Controls.Add(lbChoices)
    End Sub

    Private Sub lbChoices_DoubleClick(ByVal sender As Object, ByVal e As EventArgs) Handles lbChoices.DoubleClick
        If lbChoices.SelectedIndex < 0 Then Exit Sub
        selectedIdx = lbChoices.SelectedIndex
        DialogResult = DialogResult.OK
    End Sub
End Class
