' A settings dialog in which OK closes the form with an OK result and the begin and end word lists
' are kept in order. Picking the fifth file entry opens a file picker, reads the file's first line
' and shows its middle "@" field in lbInfo. It also disables the sort controls. The chosen path is
' written back into cbFile later through BeginInvoke.
Imports System.Windows.Forms
Public Class Recite_Setting

    Public Sub New()
        Me.Font = SystemFonts.MessageBoxFont
        InitializeComponent()
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        Me.DialogResult = DialogResult.OK

        Me.Close()
    End Sub

    Private Sub cbEndWord_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbBeginWord.SelectedIndexChanged, cbEndWord.SelectedIndexChanged
        ' Both combos share this handler and compare their texts as strings, so picking begin "b"
        ' with end "a" resets the end to the begin index.
        If (CType(cbEndWord.SelectedItem, String) < CType(cbBeginWord.SelectedItem, String)) Then
            cbEndWord.SelectedIndex = cbBeginWord.SelectedIndex
        End If
    End Sub

    Private mFileName As String
    Private Sub BrowseFile()
        Dim dialog As OpenFileDialog = New OpenFileDialog()
        dialog.RestoreDirectory = True
        dialog.InitialDirectory = Application.StartupPath + "\FRQOD"
        dialog.Filter = "法语助手单词记忆文件(*.rev)|*.rev"

        If (dialog.ShowDialog() = Windows.Forms.DialogResult.OK) Then
            Try
                Using strm As System.IO.StreamReader = New System.IO.StreamReader(New System.IO.FileStream(dialog.FileName, IO.FileMode.Open, IO.FileAccess.Read))
                    Dim s As String = strm.ReadLine()
                    Dim itms As String() = s.Split("@"c)
                    ' Only a three-field header updates lbInfo. An empty file makes s Nothing,
                    ' Split throws, and the Catch shows the message.
                    If (itms.Length = 3) Then
                        lbInfo.Text = "词库内容： " + itms(1)
                    End If
                End Using
                mFileName = dialog.FileName
                ' BeginInvoke defers setting cbFile.Text until the current selection-change event
                ' has finished.
                BeginInvoke(New EventHandler(AddressOf ShowFileName))
            Catch
                MsgBox("读取文件错误", MsgBoxStyle.Exclamation)
            End Try
        Else
            mFileName = ""
            BeginInvoke(New EventHandler(AddressOf ShowFileName))
        End If
        dialog.Dispose()
    End Sub

    Private Sub cbFile_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbFile.SelectedIndexChanged
        ' Index changes made while the form is hidden are ignored.
        If Not Me.Visible Then
            Return
        End If
        If cbFile.SelectedIndex = 4 Then
            BrowseFile()
            cbSortType.Enabled = False
            Label4.Enabled = False
        ElseIf (cbFile.SelectedIndex < 4) Then
            cbSortType.Enabled = True
            Label4.Enabled = True
        End If
    End Sub

    Private Sub ShowFileName(ByVal sender As Object, ByVal e As EventArgs)
        cbFile.Text = mFileName
    End Sub

End Class
