''' <summary>
''' About box: product, version, the given text and the registration state.
''' </summary>
Public Class frmAbout
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The layout is built in code. The label shows product name and version, the given text, and
    ''' the registration state. AcceptButton lets Enter press OK; with no CancelButton set, Esc does
    ''' not close the dialog.
    ''' </summary>
    Public Sub New(ByVal text As String)
        Me.Text = FrResource.GetText("FrmMain.btnAbout")
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(360, 150)
        Dim lb As New Label With {.Location = New Point(12, 12), .Size = New Size(336, 90)}
        lb.Text = Application.ProductName & " " & Application.ProductVersion & vbCrLf & text & vbCrLf & SystemCtrl.GetLocalRegCode()
        Dim btnOK As New Button With {.Text = "确定", .Location = New Point(273, 115), .DialogResult = DialogResult.OK}
        AcceptButton = btnOK
        Controls.AddRange(New Control() {lb, btnOK})
    End Sub
End Class
