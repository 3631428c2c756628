''' <summary>
''' Registration dialog shown while the trial count runs low: the trials left, the machine code,
''' and a licence code that is stored only once the activation passes CheckREGKey.
''' </summary>
Public Class frmREG
    Inherits System.Windows.Forms.Form

    Friend WithEvents tbLicense As New TextBox
    Friend WithEvents btnRegister As New Button
    Friend WithEvents btnBuy As New Button
    Friend WithEvents btnClose As New Button

    Public Sub New()
        Text = "注册"
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(420, 170)
        ' Read once at construction and not refreshed after a successful registration.
        Dim lbState As New Label With {.Location = New Point(12, 12), .Size = New Size(396, 20), .Text = SystemCtrl.GetLocalRegCode()}
        Dim lbMachine As New Label With {.Location = New Point(12, 40), .Size = New Size(396, 20), .Text = "机器码：" & SystemCtrl.getMachineCode()}
        Dim lbLicense As New Label With {.Location = New Point(12, 72), .Size = New Size(80, 20), .Text = "注册码："}
        tbLicense.Location = New Point(96, 70)
        tbLicense.Size = New Size(312, 20)
        btnRegister.Text = "注册"
        btnRegister.Location = New Point(120, 120)
        btnBuy.Text = "购买"
        btnBuy.Location = New Point(216, 120)
        btnClose.Text = "关闭"
        btnClose.Location = New Point(312, 120)
        btnClose.DialogResult = DialogResult.Cancel
        CancelButton = btnClose
        Controls.AddRange(New Control() {lbState, lbMachine, lbLicense, tbLicense, btnRegister, btnBuy, btnClose})
    End Sub

    ''' <summary>
    ''' Steps run in order. A local format check rejects bad codes before any online call, the
    ''' server then returns a serial for the code, and the serial must pass CheckREGKey against this
    ''' machine's code. Both registry values are written only after all three checks pass, so a
    ''' failed attempt stores nothing.
    ''' </summary>
    Private Sub btnRegister_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnRegister.Click
        Dim code As String = tbLicense.Text.Trim
        If Not SystemCtrl.ValidLicenseCode(code) Then
            MsgBox("注册码无效，请检查后重新输入。", MsgBoxStyle.Exclamation, Text)
            Exit Sub
        End If
        Dim serial As String = SystemCtrl.GetREGKeyOnline(code, False)
        ' In VB, comparing with Nothing treats Nothing as "", so an empty serial fails here just
        ' like Nothing and CheckREGKey is never called.
        If serial <> Nothing AndAlso SystemCtrl.CheckREGKey(SystemCtrl.getMachineCode(), serial) Then
            SystemCtrl.RegWriteData_User("Software\Francophonie\Eshelper\Customer Info", "LicenseCode", code)
            SystemCtrl.RegWriteData_User("Software\Francophonie\Eshelper\Customer Info", "SerialCode", serial)
            MsgBox("注册成功，感谢您的支持！", MsgBoxStyle.Information, Text)
            DialogResult = DialogResult.OK
        Else
            MsgBox("注册失败，注册码未能通过验证。", MsgBoxStyle.Exclamation, Text)
        End If
    End Sub

    ''' <summary>
    ''' Passes the form's window handle as an Int32 to showRegHelp.
    ''' </summary>
    Private Sub btnBuy_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnBuy.Click
        SystemCtrl.showRegHelp(Handle.ToInt32)
    End Sub
End Class
