Imports System.Reflection
Imports Peldatia.Parler

''' <summary>
''' The speech and translation window, built as the program builds it.
''' </summary>
Public Class ParlerTests
    <Fact>
    Public Sub StartBuildsTheWindow()
        Using f As New FormSpeechMain
            f.Show()
            Application.DoEvents()
            Assert.Equal(FrResource.GetText("Parler.Title"), f.Text)
            Dim menu As MenuStrip = f.MainMenuStrip
            Assert.Equal({"文件", "帮助"}, menu.Items.Cast(Of ToolStripItem).Select(Function(i) i.Text).ToArray)
            Assert.True(f.btnSpeak.Enabled)
            Assert.False(f.btnPause.Enabled)
            Assert.False(f.btnStop.Enabled)
            Assert.Equal(3, f.comboSpeech.Items.Count)
            Assert.Equal(5, f.comboLanguage.Items.Count)
        End Using
    End Sub
End Class
Public Class ParlerDialogProbe
    <Fact>
    Public Sub OpenFileThroughTheDialog()
        Dim file As String = IO.Path.GetTempFileName
        IO.File.WriteAllText(file, "Guten Tag", New Text.UTF8Encoding(True))
        Using f As New FormSpeechMain, ui As New UiDriver(f)
            f.Show()
            ui.FileName = file
            f.MainMenuStrip.Items(0).PerformClick()
            CType(f.MainMenuStrip.Items(0), ToolStripMenuItem).DropDownItems("btnOpen").PerformClick()
            Assert.Equal("Guten Tag", f.tbContent.Text)
        End Using
    End Sub
End Class
