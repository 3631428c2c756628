Imports System.Reflection
Imports Peldatia.Parler
Imports Peldatia.Speech

''' <summary>
''' The speech and translation window, built and used as the program and its user do.
''' </summary>
Public Class ParlerTests
    ''' <summary>
    ''' myTTS is private, so the test reads it by reflection to watch the speech engine's events and
    ''' state.
    ''' </summary>
    Private Shared Function Tts(ByVal f As FormSpeechMain) As SpeechClass
        Return UiDriver.Field(Of SpeechClass)(f, "myTTS")
    End Function

    ''' <summary>
    ''' Menu 0 is the one holding open, save and exit, and menu 1 holds help and about; items are
    ''' looked up by their Name.
    ''' </summary>
    Private Shared Function MenuItem(ByVal f As FormSpeechMain, ByVal menu As Integer, ByVal name As String) As ToolStripItem
        Return CType(f.MainMenuStrip.Items(menu), ToolStripMenuItem).DropDownItems(name)
    End Function

    Private Shared Function ContextItem(ByVal f As FormSpeechMain, ByVal name As String) As ToolStripItem
        Return f.tbContent.ContextMenuStrip.Items(name)
    End Function

    <Fact>
    Public Sub StartBuildsTheWindow()
        ' A new window shows the resource title and the two top menus; only Speak is enabled, and
        ' it lists 3 voices and 5 target languages.
        Using f As New FormSpeechMain
            f.Show()
            Assert.Equal(FrResource.GetText("Parler.Title"), f.Text)
            Assert.Equal({"文件", "帮助"}, f.MainMenuStrip.Items.Cast(Of ToolStripItem).Select(Function(i) i.Text).ToArray)
            Assert.True(f.btnSpeak.Enabled)
            Assert.False(f.btnPause.Enabled)
            Assert.False(f.btnStop.Enabled)
            Assert.Equal(3, f.comboSpeech.Items.Count)
            Assert.Equal(5, f.comboLanguage.Items.Count)
        End Using
    End Sub

    <Fact>
    Public Sub SpeakHighlightsEachWordAndReturnsToIdle()
        Using f As New FormSpeechMain
            f.Show()
            f.tbContent.Text = "Bonjour le monde"
            Dim highlighted As New List(Of String)
            ' OnWordPosChanged gives a start and length in tbContent's text, so the substrings
            ' collected are the words as they are spoken.
            AddHandler Tts(f).OnWordPosChanged, Sub(p, l) highlighted.Add(f.tbContent.Text.Substring(p, l))
            ' Ctrl+P sent through the form's KeyDown starts speaking, which disables Speak and
            ' enables Pause and Stop.
            UiDriver.Invoke(f, "FormSpeechMain_KeyDown", f, New KeyEventArgs(Keys.Control Or Keys.P))
            ' Pump runs the message loop until the condition holds and returns whether it did.
            Assert.True(UiDriver.Pump(Function() Not f.btnSpeak.Enabled))
            Assert.True(f.btnPause.Enabled AndAlso f.btnStop.Enabled)
            Assert.True(UiDriver.Pump(Function() f.btnSpeak.Enabled))
            Assert.Equal({"Bonjour", "le", "monde"}, highlighted.ToArray)
            ' At the end Stop is disabled again and no word is left selected.
            Assert.False(f.btnStop.Enabled)
            Assert.Equal(0, f.tbContent.SelectionLength)
        End Using
    End Sub

    <Fact>
    Public Sub PauseHoldsTheSpeechAndStopEndsIt()
        Using f As New FormSpeechMain
            f.Show()
            ' The sentence is repeated six times so the speech lasts long enough to be paused and
            ' resumed.
            f.tbContent.Text = String.Join(" ", Enumerable.Repeat("Guten Morgen, wie geht es dir heute?", 6))
            ContextItem(f, "btnSpeak").PerformClick()
            Assert.True(UiDriver.Pump(Function() f.btnPause.Enabled))
            ' Pause is a checked button: while it is down the audio is suspended and the
            ' highlighted position stays where it was.
            f.btnPause.PerformClick()
            Assert.True(f.btnPause.Checked)
            Assert.True(Tts(f).AudioSuspended)
            Dim at As Integer = f.tbContent.SelectionStart
            UiDriver.Pump(Function() False, 1)
            Assert.Equal(at, f.tbContent.SelectionStart)
            f.btnPause.PerformClick()
            Assert.False(Tts(f).AudioSuspended)
            Assert.True(UiDriver.Pump(Function() f.tbContent.SelectionStart > at))
            ' Stop ends the speech early, and Speak is enabled again within the longer wait.
            f.btnStop.PerformClick()
            Assert.True(UiDriver.Pump(Function() f.btnSpeak.Enabled, 5))
            Assert.False(Tts(f).Speaking)
        End Using
    End Sub

    <Fact>
    Public Sub SlidersAndVoiceListSetTheVoice()
        Using f As New FormSpeechMain
            f.Show()
            ' The speed slider maps straight onto Rate (5 gives 5), the volume slider is added to
            ' 100 (-30 gives 70), and voice index 2 is the voice whose Id ends in FRTTS.
            f.trackSpeed.Value = 5
            f.trackVol.Value = -30
            f.comboSpeech.SelectedIndex = 2
            Assert.Equal(5, Tts(f).TTS.Rate)
            Assert.Equal(70, Tts(f).TTS.Volume)
            Assert.EndsWith("FRTTS", Tts(f).TTS.Voice.Id)
        End Using
    End Sub

    <Fact>
    Public Sub SaveAsMp3WritesARealMp3()
        ' A GUID name makes sure no file with that name exists before the save.
        Dim file As String = IO.Path.Combine(IO.Path.GetTempPath, Guid.NewGuid.ToString & ".mp3")
        Using f As New FormSpeechMain, ui As New UiDriver(f)
            f.Show()
            ui.AnswerOtherDialogs = False
            f.tbContent.Text = "Bonjour tout le monde"
            ui.FileName = file
            MenuItem(f, 0, "btnSaveMp3").PerformClick()
            ' The only message expected is the success text.
            Assert.Equal({FrResource.GetText("Config.Speech.Mp3Ok")}, ui.Messages.ToArray)
            Dim head() As Byte = IO.File.ReadAllBytes(file).Take(3).ToArray
            ' The file must start with either an MPEG frame sync (0xFF followed by a byte with its
            ' top three bits set) or an ID3 tag, and its size over 1000 bytes shows that audio was
            ' written.
            Assert.True(head(0) = &HFF AndAlso (head(1) And &HE0) = &HE0 OrElse Text.Encoding.ASCII.GetString(head) = "ID3")
            Assert.True(New IO.FileInfo(file).Length > 1000)
            ' A conversion that ends before its dialog is shown is still reported.
            ui.Messages.Clear()
            ui.AnswerOtherDialogs = True
            Using con As New FrmConverting(Tts(f), file, "Salut")
                ' Sleeping between construction and ShowDialog lets the short text finish
                ' converting before the dialog opens.
                Threading.Thread.Sleep(2000)
                con.ShowDialog()
            End Using
            Assert.Equal({FrResource.GetText("Config.Speech.Mp3Ok")}, ui.Messages.ToArray)
        End Using
        IO.File.Delete(file)
    End Sub

    <Fact>
    Public Sub SaveAsMp3OfAnEmptyBoxIsRefused()
        ' Saving with an empty box gives ConvertErr and writes no file.
        Using f As New FormSpeechMain, ui As New UiDriver(f)
            f.Show()
            ui.FileName = IO.Path.Combine(IO.Path.GetTempPath, Guid.NewGuid.ToString & ".mp3")
            MenuItem(f, 0, "btnSaveMp3").PerformClick()
            Assert.Equal({FrResource.GetText("Parler.ConvertErr")}, ui.Messages.ToArray)
            Assert.False(IO.File.Exists(ui.FileName))
        End Using
    End Sub

    <Fact>
    Public Sub OpenReadsUtf8AndReportsAnUnreadableFile()
        Dim file As String = IO.Path.GetTempFileName
        ' The file is written as UTF-8 with a byte-order mark, and the box must show the decoded
        ' text without it.
        IO.File.WriteAllText(file, "Grüß Gott", New Text.UTF8Encoding(True))
        Using f As New FormSpeechMain, ui As New UiDriver(f)
            f.Show()
            ui.FileName = file
            MenuItem(f, 0, "btnOpen").PerformClick()
            Assert.Equal("Grüß Gott", f.tbContent.Text)
            ui.FileName = file
            ' ui.Chosen deletes the file once it has been picked, so the read that follows fails
            ' and OpenFail is reported.
            ui.Chosen = Sub() IO.File.Delete(file)
            MenuItem(f, 0, "btnOpen").PerformClick()
            Assert.Equal({FrResource.GetText("Parler.OpenFail")}, ui.Messages.ToArray)
        End Using
    End Sub

    <Fact>
    Public Sub TranslateTheTextOrTheSelectionFromTheRightClickMenu()
        Using f As New FormSpeechMain
            f.Show()
            f.tbContent.Text = "Bonjour le monde"
            f.comboLanguage.SelectedIndex = 0
            ' Ctrl+Enter translates the whole text into the language at index 0; in this setup a
            ' translation comes back as the target code in brackets followed by the text.
            UiDriver.Invoke(f, "FormSpeechMain_KeyDown", f, New KeyEventArgs(Keys.Control Or Keys.Enter))
            Assert.True(UiDriver.Pump(Function() f.tbTrans.Text <> ""))
            Assert.Equal("[zh-CN] Bonjour le monde", f.tbTrans.Text)
            ' Select(8, 8) picks "le monde" from "Bonjour le monde" (start 8 is the "l", length
            ' 8), and index 3 is the en target.
            f.tbContent.Select(8, 8)
            f.comboLanguage.SelectedIndex = 3
            ' A right-click ends in WM_CONTEXTMENU to the box. Mono first opens, in a modal loop, the
            ' menu it keeps in context_menu (a TextBox's own edit menu, hidden from ContextMenu).
            Assert.Null(GetType(Control).GetField("context_menu", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f.tbContent))
            ' An LParam of -1 marks a WM_CONTEXTMENU raised from the keyboard.
            UiDriver.Invoke(f.tbContent, "WndProc", Message.Create(f.tbContent.Handle, &H7B, f.tbContent.Handle, New IntPtr(-1)))
            Assert.True(UiDriver.Pump(Function() f.tbContent.ContextMenuStrip.Visible, 5))
            ContextItem(f, "btnTransSel").PerformClick()
            Assert.True(UiDriver.Pump(Function() f.tbTrans.Text = "[en] le monde"))
        End Using
    End Sub

    <Fact>
    Public Sub AnUnreachableBridgeGivesTheErrorText()
        ' The private static bridge address is swapped for port 9 on loopback, so the request
        ' fails; Finally puts the old value back for the other tests.
        Dim field As FieldInfo = GetType(Translation).GetField("URL_TranslationBridgeRequest", BindingFlags.NonPublic Or BindingFlags.Static)
        Dim url As Object = field.GetValue(Nothing)
        field.SetValue(Nothing, "http://127.0.0.1:9/api/v2/translation/getconfig")
        Try
            Using f As New FormSpeechMain
                f.Show()
                f.tbContent.Text = "Bonjour"
                ' btnTrans sits on the first ToolStrip in the second panel of the split container.
                CType(f.SplitContainer1.Panel2.Controls.OfType(Of ToolStrip).First.Items("btnTrans"), ToolStripItem).PerformClick()
                Assert.True(UiDriver.Pump(Function() f.tbTrans.Text <> ""))
                Assert.Equal(FrResource.GetText("Parler.TransError"), f.tbTrans.Text)
            End Using
        Finally
            field.SetValue(Nothing, url)
        End Try
    End Sub

    <Fact>
    Public Sub CutCopyPasteAndSelectAll()
        Using f As New FormSpeechMain, ui As New UiDriver(f)
            f.Show()
            f.tbContent.Text = "Bonjour le monde"
            ' Cutting "Bonjour " leaves "le monde", and pasting at the end appends the cut text.
            f.tbContent.Select(0, 8)
            ContextItem(f, "btnCut").PerformClick()
            Assert.Equal("le monde", f.tbContent.Text)
            Assert.Equal("Bonjour ", Clipboard.GetText)
            f.tbContent.Select(f.tbContent.TextLength, 0)
            ContextItem(f, "btnPaste").PerformClick()
            Assert.Equal("le mondeBonjour ", f.tbContent.Text)
            f.tbContent.Select(0, 2)
            ContextItem(f, "btnCopy").PerformClick()
            Assert.Equal("le", Clipboard.GetText)
            f.tbTrans.Focus()
            ' With tbTrans focused, Ctrl+V on the form turns the content box into "le", so the
            ' whole text is replaced, not only the two selected letters.
            UiDriver.Invoke(f, "FormSpeechMain_KeyDown", f, New KeyEventArgs(Keys.Control Or Keys.V))
            Assert.Equal("le", f.tbContent.Text)
            ' Ctrl+A in TextBox_KeyUp selects all of "le", a length of 2.
            UiDriver.Invoke(f, "TextBox_KeyUp", f.tbContent, New KeyEventArgs(Keys.Control Or Keys.A))
            Assert.Equal(2, f.tbContent.SelectionLength)
            ' A clipboard holding only a custom format has no text, so pasting reports PasteFail.
            Clipboard.SetDataObject(New DataObject("custom/format", New Object))
            ContextItem(f, "btnPaste").PerformClick()
            Assert.Equal({FrResource.GetText("Parler.PasteFail")}, ui.Messages.ToArray)
        End Using
    End Sub

    <Fact>
    Public Sub RightClickOnAnUnfocusedBoxSelectsAllAndTheFontDialogSetsBothBoxes()
        Using f As New FormSpeechMain, ui As New UiDriver(f)
            f.Show()
            f.tbContent.Text = "Bonjour le monde"
            f.tbTrans.Focus()
            ' A right mouse down on tbContent while another box has focus selects all of its text.
            UiDriver.Invoke(f, "tbContent_MouseDown", f.tbContent, New MouseEventArgs(MouseButtons.Right, 1, 2, 2, 0))
            Assert.Equal(f.tbContent.TextLength, f.tbContent.SelectionLength)
            ' The font dialog is recorded as DialogForm, and the same Font object is then set on
            ' both boxes and in config.Parler_Font.
            MenuItem(f, 0, "btnFont").PerformClick()
            Assert.Equal({"DialogForm"}, ui.Dialogs.ToArray)
            Assert.Same(f.tbContent.Font, f.tbTrans.Font)
            Assert.Same(f.tbContent.Font, UiDriver.Field(Of Configuration_Reciter)(f, "config").Parler_Font)
        End Using
    End Sub

    <Fact>
    Public Sub SettingsAreSavedOnCloseAndRestored()
        Using f As New FormSpeechMain
            f.Show()
            ' The window is placed partly past the right edge of the primary screen. After the
            ' settings are saved on Close and read by the new window, it is pulled left until its
            ' right edge meets the last screen's right edge; on a single 1920-wide screen, x =
            ' 1620 becomes 1220.
            f.Bounds = New Rectangle(Screen.PrimaryScreen.Bounds.Right - 300, 100, 700, 500)
            f.trackSpeed.Value = -4
            f.trackVol.Value = -20
            f.comboSpeech.SelectedIndex = 1
            f.comboLanguage.SelectedIndex = 4
            f.SplitContainer1.SplitterDistance = 150
            f.Close()
        End Using
        Using f As New FormSpeechMain
            f.Show()
            Assert.Equal(-4, f.trackSpeed.Value)
            Assert.Equal(-20, f.trackVol.Value)
            Assert.Equal(1, f.comboSpeech.SelectedIndex)
            Assert.Equal(4, f.comboLanguage.SelectedIndex)
            Assert.Equal(150, f.SplitContainer1.SplitterDistance)
            Assert.Equal(New Rectangle(Screen.AllScreens.Last.Bounds.Right - 700, 100, 700, 500), f.Bounds)
        End Using
    End Sub

    <Fact>
    Public Sub HelpAboutAndExit()
        Using f As New FormSpeechMain, ui As New UiDriver(f)
            f.Show()
            ' Help records no dialog, only About does; Exit either disposes the window or hides
            ' it.
            MenuItem(f, 1, "btnHelp").PerformClick()
            MenuItem(f, 1, "btnAbout").PerformClick()
            Assert.Equal({"frmAbout"}, ui.Dialogs.ToArray)
            MenuItem(f, 0, "bExit").PerformClick()
            Assert.True(f.IsDisposed OrElse Not f.Visible)
        End Using
    End Sub

    <Fact>
    Public Sub LowTrialCountShowsTheRegistrationDialogAndCountsDown()
        Const key As String = "Software\Francophonie\Zalvoria\Customer Info"
        ' With 10 runs left, just constructing the window shows frmREG and lowers the count to 9.
        SystemCtrl.RegWriteData_User(key, "TimesLeft3", 10)
        Try
            Using ui As New UiDriver(), f As New FormSpeechMain
                Assert.Equal({"frmREG"}, ui.Dialogs.ToArray)
                Assert.Equal(9, CInt(SystemCtrl.RegReadData_User(key, "TimesLeft3", Nothing)))
            End Using
            Using ui As New UiDriver(), reg As New frmREG
                reg.Show()
                reg.tbLicense.Text = "XABCDE-FGHIJ-KLMNO-PQR"
                ' A malformed license gets the rejection message, and no SerialCode is stored
                ' under the other product key.
                reg.btnRegister.PerformClick()
                Assert.Equal({"注册码无效，请检查后重新输入。"}, ui.Messages.ToArray)
            End Using
            Assert.Equal("", SystemCtrl.RegReadData_User("Software\Francophonie\Eshelper\Customer Info", "SerialCode", ""))
        Finally
            SystemCtrl.RegDeleteKey_User(key, "TimesLeft3")
        End Try
    End Sub
End Class

''' <summary>
''' The rules the speech window rests on.
''' </summary>
Public Class SpeechRulesTests
    ''' <summary>
    ''' Runs one Auto translation and waits up to 20 seconds on an event that OnGotExplainAsync
    ''' sets, so the result can arrive on another thread; a timeout fails the test.
    ''' </summary>
    Private Shared Function Translate(ByVal text As String) As String
        Dim t As New Translation
        Dim result As String = Nothing
        Dim done As New Threading.ManualResetEvent(False)
        AddHandler t.OnGotExplainAsync, Sub(d)
                                            result = d.Explain
                                            done.Set()
                                        End Sub
        t.StartTranslate(text, Translation.TranslateLanguages.Auto)
        Assert.True(done.WaitOne(20000))
        Return result
    End Function

    <Fact>
    Public Sub AutoTranslatesChineseToTheNativeLanguageAndElseToChinese()
        FrResource.Initialize()
        ' Chinese text goes to the native language, which is es in this setup, and any other text
        ' goes to zh-CN.
        Assert.Equal("[es] 你好世界", Translate("你好世界"))
        Assert.Equal("[zh-CN] Buenos días", Translate("Buenos días"))
    End Sub

    <Fact>
    Public Sub StopWhilePausedResumesAndReportsTheStop()
        FrResource.Initialize()
        Dim s As New SpeechClass
        Dim stopped As New Threading.ManualResetEvent(False)
        AddHandler s.OnAudioStop, Sub() stopped.Set()
        s.Speak(String.Join(" ", Enumerable.Repeat("Hola, buenos días", 10)))
        ' While paused no stop event is raised; StopSpeak clears the pause, raises OnAudioStop and
        ' leaves Speaking False.
        s.PauseSpeak()
        Assert.True(s.AudioSuspended)
        Assert.False(stopped.WaitOne(500))
        s.StopSpeak()
        Assert.False(s.AudioSuspended)
        Assert.True(stopped.WaitOne(10000))
        Assert.False(s.Speaking)
    End Sub

    <Fact>
    Public Sub AShortOrBrokenSettingsFileGivesDefaults()
        Dim file As String = FrDBConstants.myUserAppDataPath & "/Configuration_rev.dat"
        Dim saved As New Configuration_Reciter With {.Parler_Speed = 3}
        Configuration_Reciter.SaveConfiguration(saved)
        Try
            Dim loaded As Configuration_Reciter = Nothing
            Configuration_Reciter.LoadConfiguration(loaded)
            Assert.Equal(3, loaded.Parler_Speed)
            ' Both a 100-byte file of zeros and a 400-byte file of sevens load defaults with
            ' Parler_Speed 0, while the normal round trip keeps 3.
            For Each content As Byte() In {New Byte(99) {}, Enumerable.Repeat(CByte(7), 400).ToArray}
                IO.File.WriteAllBytes(file, content)
                Dim config As Configuration_Reciter = Nothing
                Configuration_Reciter.LoadConfiguration(config)
                Assert.Equal(0, config.Parler_Speed)
            Next
        Finally
            IO.File.Delete(file)
        End Try
    End Sub
End Class
