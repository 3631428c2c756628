Imports System.Reflection
Imports Peldatia.FrKey

''' <summary>
''' The screen key bar, started through the program's own Main.
''' </summary>
Public Class FrKeyTests
    ''' <summary>
    ''' Registry path under the current user where the trial counter value TimesLeft3 is stored;
    ''' only the trial test writes the value, and it always deletes it again.
    ''' </summary>
    Private Const TrialKey As String = "Software\Francophonie\Dehelper\Customer Info"

    ''' <summary>
    ''' Runs submain.Main; onBar gets each key bar shown, which is then closed.
    ''' </summary>
    Private Shared Sub RunMain(ByVal ui As UiDriver, Optional ByVal onBar As Action(Of FrmFrkey) = Nothing)
        ' Invoke below blocks until Main returns, so this 100 ms timer ticks on the UI thread
        ' while Main's message loop runs, passes each visible bar to onBar and then closes it.
        Dim watch As New Timer With {.Interval = 100, .Enabled = True}
        AddHandler watch.Tick, Sub()
                                   ' ToArray takes a snapshot first because Close changes
                                   ' Application.OpenForms while the loop runs; a closed bar is no
                                   ' longer visible, so a later tick does not hand it on again.
                                   For Each bar As FrmFrkey In Application.OpenForms.OfType(Of FrmFrkey).Where(Function(b) b.Visible).ToArray
                                       If onBar IsNot Nothing Then onBar(bar)
                                       bar.Close()
                                   Next
                               End Sub
        Try
            ' submain is found by name in the assembly of FrmFrkey and its Main is invoked with no
            ' arguments, so the test goes through the same start-up path as the program.
            GetType(FrmFrkey).Assembly.GetType("Peldatia.FrKey.submain").GetMethod("Main").Invoke(Nothing, Nothing)
        Finally
            ' Disposing the timer in Finally stops the polling even when Main throws, so a stale
            ' tick cannot close bars that belong to a later test.
            watch.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub StartShowsTheBarBehindTheTrialCheck()
        Dim shown As FrmFrkey = Nothing
        Using ui As New UiDriver
            RunMain(ui, Sub(b) shown = b)
            Assert.Empty(ui.Dialogs)
        End Using
        Assert.NotNull(shown)
        Assert.True(shown.TopMost)
    End Sub

    <Fact>
    Public Sub EachLetterIsTypedByItsAltCode()
        Dim log As String = IO.Path.GetTempFileName
        ' The variable points the key bar at a temp file, where each sent key event becomes one
        ' line of three numbers; the test then compares those lines.
        Environment.SetEnvironmentVariable("PELDATIA_KEYLOG", log)
        ' Code page 437 turns a button's decimal Alt code into the character it types, so the Tag,
        ' read as one byte, must decode to the button's text.
        Dim cp437 As Text.Encoding = Text.Encoding.GetEncoding(437)
        Dim letters As New List(Of String)
        Try
            Using ui As New UiDriver
                RunMain(ui, Sub(bar)
                                ' Only tagged buttons are letter keys, and they are searched
                                ' inside the bar's first child control.
                                For Each key As Button In bar.Controls(0).Controls.OfType(Of Button).Where(Function(b) b.Tag IsNot Nothing)
                                    ' Emptying the log before each click leaves only the events of
                                    ' that one key.
                                    IO.File.WriteAllText(log, "")
                                    key.PerformClick()
                                    Dim code As String = CStr(key.Tag)
                                    Assert.Equal(key.Text, cp437.GetString({CByte(code)}))
                                    ' Worked case for tag "130": Alt down (18) is sent first, then
                                    ' down and up for the numpad keys 97, 99 and 96 (96 plus each
                                    ' digit), then Alt up with the key-up flag 2.
                                    Dim expected As New List(Of String) From {"18 0 0"}
                                    For Each digit As Char In code
                                        expected.Add((96 + AscW(digit) - 48) & " 0 0")
                                        expected.Add((96 + AscW(digit) - 48) & " 0 2")
                                    Next
                                    expected.Add("18 0 2")
                                    Assert.Equal(expected, IO.File.ReadAllLines(log))
                                    letters.Add(key.Text)
                                Next
                            End Sub)
            End Using
        Finally
            Environment.SetEnvironmentVariable("PELDATIA_KEYLOG", Nothing)
        End Try
        ' Comparing the joined letters also checks the order in which the buttons sit in the
        ' panel.
        Assert.Equal("éèêëàâäçîïôöùûüßÉÄÇÖÜ", String.Concat(letters))
    End Sub

    <Fact>
    Public Sub LowTrialCountShowsTheRegistrationDialogAndZeroEnds()
        Try
            ' A stored count of 5 makes Main show the registration dialog before the bar, and the
            ' run lowers the count by one, from 5 to 4.
            SystemCtrl.RegWriteData_User(TrialKey, "TimesLeft3", 5)
            Dim shown As Boolean
            Using ui As New UiDriver
                RunMain(ui, Sub(b) shown = True)
                Assert.Equal({"frmREG"}, ui.Dialogs.ToArray)
            End Using
            Assert.True(shown)
            Assert.Equal(4, CInt(SystemCtrl.RegReadData_User(TrialKey, "TimesLeft3", Nothing)))
            ' Starting from 1, the dialog still appears but Main ends without ever showing a bar.
            SystemCtrl.RegWriteData_User(TrialKey, "TimesLeft3", 1)
            shown = False
            Using ui As New UiDriver
                RunMain(ui, Sub(b) shown = True)
                Assert.Equal({"frmREG"}, ui.Dialogs.ToArray)
            End Using
            Assert.False(shown)
        Finally
            ' Deleting the value leaves the other tests starting with no trial count stored.
            SystemCtrl.RegDeleteKey_User(TrialKey, "TimesLeft3")
        End Try
    End Sub
End Class
