''' <summary>
''' Edits the note of a word; OK puts the text in myAnnoText.
''' </summary>
Public Class frmAnnoAdd
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Starts as the passed note and changes only on OK, so after Cancel the caller still reads the
    ''' original note.
    ''' </summary>
    Public myAnnoText As String
    Friend tbNote As New TextBox
    Friend WithEvents btnOK As New Button

    Public Sub New(ByVal note As String, ByVal word As String)
        myAnnoText = note
        Text = word
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(360, 200)
        tbNote.Location = New Point(12, 12)
        tbNote.Size = New Size(336, 140)
        tbNote.Multiline = True
        tbNote.Text = note
        btnOK.Text = "确定"
        btnOK.Location = New Point(192, 165)
        Dim btnCancel As New Button With {.Text = FrResource.GetText("BtnCancel"), .Location = New Point(273, 165), .DialogResult = DialogResult.Cancel}
        CancelButton = btnCancel
        Controls.AddRange(New Control() {tbNote, btnOK, btnCancel})
    End Sub

    ''' <summary>
    ''' btnOK has no DialogResult of its own, so the text is copied before setting DialogResult,
    ''' which closes the modal dialog. AcceptButton is left unset, so Enter in the multiline box
    ''' adds a line.
    ''' </summary>
    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnOK.Click
        myAnnoText = tbNote.Text
        DialogResult = DialogResult.OK
    End Sub
End Class
