' A Windows Forms window that reads text aloud with a speech engine, saves it as an audio file and
' sends text to an online translator. The constructor wires SpeechClass events, loads the saved
' configuration and runs a use counter kept in the user registry. CreateBar builds every toolbar,
' menu and context-menu item, and all of them send their clicks to Bar_ItemClick, which dispatches
' on the item's Name. Speech events switch the play, pause and stop buttons and highlight the
' spoken word in currentTextbox, the box that speaking and saving act on. Translation results may
' arrive off the UI thread and are marshalled back with BeginInvoke, and on closing the control
' values are copied into config and saved for the next start.
Imports System.IO
Imports Peldatia.FrDataBase
Imports Peldatia.Speech

Public Class FormSpeechMain    '系统主表单

    ''' <summary>
    ''' Set only while the constructor runs; comboSpeech_SelectedIndexChanged returns early while it
    ''' is True, so index changes then do not stop speech or switch the voice.
    ''' </summary>
    Private Loading As Boolean = False
    Private myTTS As SpeechClass
    ''' <summary>
    ''' One TTSListItem per voice, added in the same order as comboSpeech's items, so a combo index
    ''' is also an index into this list; Main_Closing relies on that to read the chosen ModeId.
    ''' </summary>
    Private TTSList As ArrayList
    ''' <summary>
    ''' Loaded in the constructor, read by the Load handler and CreateBar, and written back to
    ''' storage in Main_Closing.
    ''' </summary>
    Private config As Configuration_Reciter
    ''' <summary>
    ''' Switched by the focus handlers only when the engine is idle, so a focus change during speech
    ''' does not move the word highlighting to the other box.
    ''' </summary>
    Private currentTextbox As TextBox '当前文本框，包括tbContent/tbTrans
    ''' <summary>
    ''' Created on the first translation request only.
    ''' </summary>
    Private myTrans As Translation

    Sub New()
        MyBase.New()
        Loading = True
        FrResource.Initialize()
        myTTS = New SpeechClass
        AddHandler myTTS.OnAudioStart, AddressOf AudioStart
        AddHandler myTTS.OnAudioStop, AddressOf AudioStop
        AddHandler myTTS.OnWordPosChanged, AddressOf WordPosChanged
        ' The configuration must be loaded before the fonts below are applied from it.
        Configuration_Reciter.LoadConfiguration(config)
        Me.InitializeComponent()
        tbContent.Font = config.Parler_Font
        tbTrans.Font = config.Parler_Font

        ' Reads the stored counter (default "51"), subtracts one and floors it at 0. The default
        ' gives 50, which is not below 30, so nothing is written and no dialog opens; a stored
        ' "10" gives 9, which is written back and the registration dialog is shown.
        Dim leftTimes As Integer = Math.Max(0, CInt(SystemCtrl.RegReadData_User("Software\Francophonie\Zalvoria\Customer Info", "TimesLeft3", "51")) - 1)
        If leftTimes < 30 Then
            SystemCtrl.RegWriteData_User("Software\Francophonie\Zalvoria\Customer Info", "TimesLeft3", leftTimes)
            Dim r As New frmREG
            r.ShowDialog()
        End If
        ' A stored value of 1 or less gives 0, so after the dialog closes the process ends at
        ' once.
        If leftTimes < 1 Then End
        Loading = False
    End Sub

    Private Sub FormSpeechMain_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        Select Case e.KeyData
            Case Keys.Control + Keys.Enter
                StartTranslation(tbContent.Text)

            Case Keys.Control + Keys.P
                btnSpeak.PerformClick()

            ' Only when tbContent lacks focus: the whole text is replaced by the clipboard text
            ' and the caret is put at its end. When tbContent has focus, the text box handles the
            ' paste itself.
            Case Keys.Control + Keys.V
                If tbContent.Focused = False Then
                    tbContent.Focus()
                    tbContent.Text = Clipboard.GetText
                    tbContent.SelectionStart = tbContent.TextLength
                End If
        End Select
    End Sub

    Private Sub FormSpeechMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        currentTextbox = tbContent
        ' Both coordinates at or below zero is taken to mean no saved position, so the window is
        ' centred with a default size; a window saved exactly at 0,0 therefore also falls back to
        ' the default.
        If config.Parler_Bound.X <= 0 AndAlso config.Parler_Bound.Y <= 0 Then
            Me.StartPosition = FormStartPosition.CenterScreen

            Me.ClientSize = New Size(740, 530)
            SplitContainer1.Size = New Size(640, 375)
        Else
            '检查窗体是否出界
            Dim scr() = System.Windows.Forms.Screen.AllScreens
            ' Only the last screen in AllScreens is checked. Example: that screen's right edge at
            ' 1920 and a saved window at X 1800 with width 740 gives 2540, which exceeds 1910, so
            ' X becomes 1920 - 740 = 1180.
            If (config.Parler_Bound.X + config.Parler_Bound.Width) > scr(scr.Length - 1).Bounds.Right - 10 Then
                config.Parler_Bound.X = scr(scr.Length - 1).Bounds.Right - config.Parler_Bound.Width
            End If
            Me.Bounds = config.Parler_Bound
            SplitContainer1.SplitterDistance = config.Parler_SplitterDistance
        End If
    End Sub

    Private Sub CreateBar()
        Dim MenuMain As New MenuStrip, menuparent As ToolStripMenuItem
        Me.MainMenuStrip = MenuMain
        Dim bar As New ToolStrip, subBar As ToolStrip
        Dim contextMenuMain As New ContextMenuStrip

        ' These ToolStripManager settings apply to every tool strip in the application, not just
        ' this form.
        ToolStripManager.RenderMode = System.Windows.Forms.ToolStripManagerRenderMode.Professional
        ToolStripManager.VisualStylesEnabled = False

        StatusBar1.Text = FrResource.GetText("Parler.Status")

        ' Speak starts enabled while pause and stop start disabled; AudioStart and AudioStop flip
        ' all three as playback begins and ends.
        Me.btnSpeak = CreateNewBtn("btnSpeak", FrResource.GetText("Parler.btnSpeak"), "快捷键 Ctrl + P", "player_play.png", False, True)
        bar.Items.Add(Me.btnSpeak)
        Me.btnPause = CreateNewBtn("btnPause", FrResource.GetText("Parler.btnPause"), Nothing, "player_pause.png", False, False)
        bar.Items.Add(Me.btnPause)
        Me.btnStop = CreateNewBtn("btnStop", FrResource.GetText("Parler.btnStop"), Nothing, "player_stop.png", False, False)
        bar.Items.Add(Me.btnStop)

        bar.Items.Add(New ToolStripSeparator)
        bar.Items.Add(New ToolStripLabel(FrResource.GetText("Config.Speech.Speed")))
        ' -10 to 10 is the SAPI Rate range, so trackSpeed_ValueChanged assigns the value
        ' unchanged.
        Me.trackSpeed = New TrackBar
        Me.trackSpeed.AutoSize = False
        Me.trackSpeed.Height = 16
        Me.trackSpeed.Maximum = 10
        Me.trackSpeed.Minimum = -10
        trackSpeed.Size = New Size(80, 16)
        Me.trackSpeed.Value = config.Parler_Speed
        bar.Items.Add(New ToolStripControlHost(Me.trackSpeed))
        bar.Items.Add(New ToolStripLabel(FrResource.GetText("Config.Speech.lbVolume")))
        ' -80 to 0 becomes 20 to 100 after trackVol_ValueChanged adds 100, inside SAPI's 0 to 100
        ' Volume range.
        Me.trackVol = New TrackBar
        Me.trackVol.AutoSize = False
        Me.trackVol.Height = 16
        Me.trackVol.Maximum = 0
        Me.trackVol.Minimum = -80
        trackVol.Size = New Size(80, 16)
        Me.trackVol.Value = config.Parler_Vol
        bar.Items.Add(New ToolStripControlHost(Me.trackVol))

        Me.comboSpeech = New ToolStripComboBox("cbSpeechEng")
        Me.comboSpeech.Size = New Size(150, 25)
        Me.comboSpeech.DropDownStyle = ComboBoxStyle.DropDownList
        bar.Items.Add(Me.comboSpeech)

        bar.Items.Add(New ToolStripSeparator)
        ' The File menu adds a second item with the same Name, so both reach the same case in
        ' Bar_ItemClick; btnSpeak and btnFont are likewise shared between bars and menus.
        bar.Items.Add(CreateNewBtn("btnSaveMp3", FrResource.GetText("Parler.btnSaveMp3"), Nothing, "savemp3.png", True, True))
        Me.TTSList = New ArrayList()
        Dim i As Integer
        ' Any exception while listing voices is swallowed, which can leave TTSList empty or partly
        ' filled; an empty list triggers the warning below.
        Try
            Dim tokens As ISpeechObjectTokens = myTTS.TTS.GetVoices(, )
            ' With no saved voice id, the DETTS token path is used. Every token whose Id ends with
            ' the saved id becomes the active voice, so if several match, the last one wins.
            If config.Parler_TTSModeID = Nothing Then
                config.Parler_TTSModeID = "HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Speech\Voices\Tokens\DETTS"
            End If
            For Each token As SpObjectToken In tokens
                If token.Id.EndsWith(config.Parler_TTSModeID) Then
                    myTTS.TTS.Voice = token
                End If

                ' The DETTS token is listed under a localized default-engine name instead of its
                ' own description.
                If token.Id = "HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Speech\Voices\Tokens\DETTS" Then
                    Me.TTSList.Add(New TTSListItem(FrResource.GetText("Config.Speech.DefaultEngine"), token.Id, i))
                Else
                    Me.TTSList.Add(New TTSListItem(token.GetDescription, token.Id, i))
                End If
                i += 1
            Next
        Catch ex As Exception
        End Try

        If Me.TTSList.Count = 0 Then
            MsgBox(FrResource.GetText("Config.Speech.InitError"), MsgBoxStyle.Exclamation, Me.Text)
        Else
            For i = 0 To Me.TTSList.Count - 1
                Me.comboSpeech.Items.Add(CType(Me.TTSList.Item(i), TTSListItem).ModeName)
                ' Setting SelectedIndex raises comboSpeech_SelectedIndexChanged, which stops
                ' speech and calls SelectVoiceByIdx unless Loading is True.
                If CType(Me.TTSList.Item(i), TTSListItem).ModeId.EndsWith(config.Parler_TTSModeID) Then
                    Me.comboSpeech.SelectedIndex = i
                End If
            Next
        End If

        menuparent = New System.Windows.Forms.ToolStripMenuItem(FrResource.GetText("Parler.mnuFile"))
        menuparent.DropDownItems.Add(CreateNewBtn("btnOpen", FrResource.GetText("Parler.btnOpen"), Nothing, Nothing, True))
        menuparent.DropDownItems.Add(CreateNewBtn("btnSaveMp3", FrResource.GetText("Parler.btnSaveMp3"), Nothing, Nothing, True))
        menuparent.DropDownItems.Add(New ToolStripSeparator)
        menuparent.DropDownItems.Add(CreateNewBtn("btnFont", FrResource.GetText("Parler.btnFont"), Nothing, Nothing, True))
        menuparent.DropDownItems.Add(CreateNewBtn("bExit", FrResource.GetText("Parler.btnExit"), Nothing, Nothing, True))
        MenuMain.Items.Add(menuparent)

        menuparent = New System.Windows.Forms.ToolStripMenuItem(FrResource.GetText("Parler.mnuHelp"))
        menuparent.DropDownItems.Add(CreateNewBtn("btnHelp", FrResource.GetText("FrmMain.btnShowHelp"), Nothing, Nothing, True))
        menuparent.DropDownItems.Add(CreateNewBtn("btnAbout", FrResource.GetText("FrmMain.btnAbout"), Nothing, Nothing, True))
        MenuMain.Items.Add(menuparent)

        contextMenuMain.Items.Add(CreateNewBtn("btnCut", FrResource.GetText("Parler.btnCut"), Nothing, Nothing, True))
        contextMenuMain.Items.Add(CreateNewBtn("btnCopy", FrResource.GetText("FrmMain.btnCopy"), Nothing, "btnCopy.png", True))
        contextMenuMain.Items.Add(CreateNewBtn("btnPaste", FrResource.GetText("Parler.btnPaste"), Nothing, Nothing, True))
        contextMenuMain.Items.Add(New ToolStripSeparator)
        contextMenuMain.Items.Add(CreateNewBtn("btnSpeak", FrResource.GetText("FrmMain.btnSpeakSelect"), Nothing, "btnToolSpeak.png", True))
        contextMenuMain.Items.Add(CreateNewBtn("btnTransSel", FrResource.GetText("Parler.BtnTransSel"), Nothing, Nothing, True))
        contextMenuMain.Items.Add(CreateNewBtn("btnFont", FrResource.GetText("FrmMain.btnFont"), Nothing, Nothing, True))

        subBar = New ToolStrip
        subBar.Items.Add(New ToolStripLabel(FrResource.GetText("Parler.Trans")))
        comboLanguage = New System.Windows.Forms.ToolStripComboBox("cbLanguage")
        comboLanguage.Size = New Size(160, 25)
        comboLanguage.Items.Add(FrResource.GetText("Parler.Trans1"))
        comboLanguage.Items.Add(FrResource.GetText("Parler.Trans2"))
        comboLanguage.Items.Add(FrResource.GetText("Parler.Trans3"))
        comboLanguage.Items.Add(FrResource.GetText("Parler.Trans4"))
        comboLanguage.Items.Add(FrResource.GetText("Parler.Trans5"))

        ' StartTranslation casts this index straight to Translation.TranslateLanguages, so the
        ' order of the five entries must follow that enum's numeric values.
        comboLanguage.SelectedIndex = config.Parler_TransSelectedIdx
        comboLanguage.DropDownStyle = ComboBoxStyle.DropDownList
        subBar.Items.Add(comboLanguage)
        subBar.Items.Add(New ToolStripSeparator)
        subBar.Items.Add(CreateNewBtn("btnTrans", FrResource.GetText("Parler.BtnTrans"), "快捷键 Ctrl + Enter", "translate.png", True))
        ' Only tbContent gets the context menu, and its copy, cut and paste cases in Bar_ItemClick
        ' act on tbContent.
        tbContent.ContextMenuStrip = contextMenuMain
        ' Under Mono a TextBox keeps an edit menu of its own, which opens instead of the strip.
        tbContent.ContextMenu = Nothing

        Me.Controls.Add(bar)
        SplitContainer1.Panel2.Controls.Add(tbTrans)
        SplitContainer1.Panel2.Controls.Add(subBar)

        Me.Controls.Add(MenuMain)
    End Sub

    ''' <summary>
    ''' Builds a menu item or toolbar button whose click goes to Bar_ItemClick. The Name given here
    ''' is the dispatch key there, a Nothing tooltip is skipped, and the icon is drawn at its own
    ''' size without scaling.
    ''' </summary>
    Private Function CreateNewBtn(ByVal name As String, ByVal text As String, ByVal tooltip As String, ByVal IconResName As String, Optional ByVal IsMenuItem As Boolean = False, Optional ByVal enabled As Boolean = True) As ToolStripItem
        Dim btn As ToolStripItem

        If IsMenuItem Then
            btn = New ToolStripMenuItem(text, Nothing, AddressOf Bar_ItemClick)
        Else
            btn = New ToolStripButton(text, Nothing, AddressOf Bar_ItemClick)
        End If

        btn.Name = name
        If tooltip <> Nothing Then btn.ToolTipText = tooltip
        If Not IconResName Is Nothing Then
            btn.Image = FrResource.GetImage(IconResName)
            btn.ImageScaling = ToolStripItemImageScaling.None
        End If
        If enabled = False Then
            btn.Enabled = False
        End If

        Return btn
    End Function

    '自动侦测当前文本框
    Private Sub DetectCurrentTextBox()
        ' Falls back to tbContent when tbTrans is blank or begins with a Chinese character;
        ' otherwise it keeps whatever box the focus handlers chose. Example: tbTrans holding "
        ' 你好" trims to "你好", its first character is Chinese, so tbContent is used.
        Dim str As String
        str = tbTrans.Text.Trim()
        If str = "" OrElse SystemCtrl.CheckCharType(str(0)) = DBEnums.CHAR_TYPE.CHINESE_CHAR Then
            currentTextbox = tbContent
        End If
    End Sub

    ''' <summary>
    ''' Dispatches on the item's Name. An unknown name matches no case, yet still reaches the
    ''' registry write at the end.
    ''' </summary>
    Private Sub Bar_ItemClick(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim btn As ToolStripItem = CType(sender, ToolStripItem)

        Select Case btn.Name
            Case "btnSpeak"
                DetectCurrentTextBox()
                myTTS.Speak(currentTextbox.Text)

            Case "btnPause"
                ' The Checked flag records whether speech is paused; AudioStop clears it when
                ' playback ends.
                btnPause.Checked = Not btnPause.Checked
                If btnPause.Checked Then
                    myTTS.PauseSpeak()
                Else
                    myTTS.ResumeSpeak()
                End If

            Case "btnStop"
                myTTS.StopSpeak()

            Case "btnSaveMp3"
                DetectCurrentTextBox()
                ' Blank text is rejected before any file dialog opens.
                If currentTextbox.Text.Trim() = "" Then
                    MsgBox(FrResource.GetText("Parler.ConvertErr"), MsgBoxStyle.Exclamation, Me.Text)
                    Exit Sub
                End If
                Dim odFile As SaveFileDialog = New SaveFileDialog()
                odFile.RestoreDirectory = True
                odFile.Filter = "Mp3文件 (*.mp3)|*.mp3|所有文件 (*.*)|*.*"
                If odFile.ShowDialog = DialogResult.OK Then
                    ' Playback is stopped first, which resets the buttons and the highlight,
                    ' before FrmConverting takes the same SpeechClass instance.
                    AudioStop()
                    Dim con As New FrmConverting(myTTS, odFile.FileName, currentTextbox.Text)
                    con.ShowDialog()
                    con.Dispose()
                End If

            Case "btnOpen"
                Dim odFile As OpenFileDialog = New OpenFileDialog()
                odFile.Filter = "文本文件 (*.txt)|*.txt|所有文件 (*.*)|*.*"
                odFile.RestoreDirectory = True
                If odFile.ShowDialog = DialogResult.OK Then
                    Try
                        ' Any failure to open or read the file shows a message and leaves
                        ' tbContent unchanged.
                        Dim fst As System.IO.StreamReader = New StreamReader(New FileStream(odFile.FileName, FileMode.Open))
                        tbContent.Text = fst.ReadToEnd
                        fst.Close()
                    Catch ex As Exception
                        MsgBox(FrResource.GetText("Parler.OpenFail"), MsgBoxStyle.Critical)
                    End Try

                End If

            Case "btnAbout"
                Dim f As New frmAbout("")
                f.ShowDialog()
                f.Dispose()

            Case "btnHelp"
                SystemCtrl.ShowHelp()

            Case "bExit"
                Me.Close()

            Case "btnCopy"
                ' Copy, cut and paste always work on tbContent, whatever currentTextbox is.
                If tbContent.SelectedText <> "" Then
                    Clipboard.SetDataObject(tbContent.SelectedText)
                End If

            Case "btnCut"
                If tbContent.SelectedText <> "" Then
                    Clipboard.SetDataObject(tbContent.SelectedText)
                    tbContent.SelectedText = ""
                End If

            Case "btnPaste"
                Dim data As IDataObject = Clipboard.GetDataObject()
                ' Only Unicode text is pasted, and it replaces the current selection; any other
                ' clipboard content shows a warning.
                If data.GetDataPresent(DataFormats.UnicodeText) Then
                    tbContent.SelectedText = CStr(data.GetData(DataFormats.UnicodeText))
                Else
                    MsgBox(FrResource.GetText("Parler.PasteFail"), MsgBoxStyle.Exclamation, Me.Text)
                End If

            Case "btnTrans"
                StartTranslation(tbContent.Text)

            Case "btnTransSel"
                Dim t As String = tbContent.SelectedText
                ' With no selection, the whole of tbContent is translated.
                If t = Nothing Then t = tbContent.Text
                StartTranslation(t)

            Case "btnFont"
                Dim fd As New FontDialog
                If fd.ShowDialog() = DialogResult.OK Then
                    tbContent.Font = fd.Font
                    tbTrans.Font = fd.Font
                    ' The font is kept in config, so Main_Closing saves it and the constructor
                    ' reapplies it at the next start.
                    config.Parler_Font = fd.Font
                End If
                fd.Dispose()
        End Select

        ' Runs after every case, including the exit item, and always writes the same value.
        SystemCtrl.RegWriteData_User("SOFTWARE\Microsoft\Speech\Voices\Tokens\FRTTS", "Frequency", "11")
    End Sub

    Private Sub StartTranslation(ByVal t As String)
        ' Empty or Nothing text puts a notice in tbTrans and never contacts the translator.
        If t = Nothing Then tbTrans.Text = FrResource.GetText("Parler.TransNull") : Return
        ' The handler is attached only when the object is first created, so repeated translations
        ' do not stack handlers.
        If myTrans Is Nothing Then
            myTrans = New Translation
            AddHandler myTrans.OnGotExplainAsync, AddressOf Me.GotExplainAsync
        End If
        myTrans.StartTranslate(t, CType(comboLanguage.SelectedIndex, Translation.TranslateLanguages))
        ' The busy cursor and status stay until GotExplainUpdate restores them.
        Me.Cursor = Cursors.AppStarting
        StatusBar1.Text = FrResource.GetText("Parler.Status2")
    End Sub

    ''' <summary>
    ''' The result may arrive on another thread. BeginInvoke queues the update on tbTrans's UI
    ''' thread and passes the data as the sender argument.
    ''' </summary>
    Private Sub GotExplainAsync(ByVal exp As OnlineDicData)
        'Translation exists, update the interface
        tbTrans.BeginInvoke(New EventHandler(AddressOf GotExplainUpdate), exp, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' GotExplainAsync passes the OnlineDicData as the sender, so o carries it.
    ''' </summary>
    Private Sub GotExplainUpdate(ByVal o As Object, ByVal e As EventArgs)
        Dim d As OnlineDicData = CType(o, OnlineDicData)
        'Translation exists, update the interface
        tbTrans.Text = d.Explain
        ' Focusing tbTrans raises tbTrans_GotFocus, which makes it currentTextbox when speech is
        ' idle, so Speak then reads the translation.
        tbTrans.Focus()
        tbTrans.SelectionLength = tbTrans.TextLength
        Me.Cursor = Cursors.Default
        StatusBar1.Text = FrResource.GetText("Parler.Status") + "（该解释未经过人工核对，仅供参考）"
    End Sub

    ''' <summary>
    ''' Raised by SpeechClass when playback begins; only stop and pause are usable while it plays.
    ''' </summary>
    Private Sub AudioStart()
        Me.btnSpeak.Enabled = False
        Me.btnStop.Enabled = True
        Me.btnPause.Enabled = True
        StatusBar1.Text = FrResource.GetText("Parler.Status1")
    End Sub

    ''' <summary>
    ''' Also called directly before saving to a file. It clears the suspended flag and the pause
    ''' check so the next playback starts unpaused, and it removes the word highlight.
    ''' </summary>
    Private Sub AudioStop()
        myTTS.AudioSuspended = False
        Me.btnSpeak.Enabled = True
        Me.btnStop.Enabled = False
        Me.btnPause.Enabled = False
        Me.btnPause.Checked = False
        currentTextbox.SelectionLength = 0
        StatusBar1.Text = FrResource.GetText("Parler.Status")
    End Sub

    ''' <summary>
    ''' Selects the word being spoken. The offsets index into the text given to Speak, which is
    ''' currentTextbox.Text, so the highlight lines up while that box is unchanged.
    ''' </summary>
    Private Sub WordPosChanged(ByVal CharacterPosition As Integer, ByVal Length As Integer)
        currentTextbox.SelectionStart = CharacterPosition
        currentTextbox.SelectionLength = Length
    End Sub

    Private Sub trackSpeed_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles trackSpeed.ValueChanged
        myTTS.TTS.Rate = trackSpeed.Value
    End Sub

    Private Sub comboSpeech_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles comboSpeech.SelectedIndexChanged
        If Loading Then Exit Sub
        ' Speech is stopped before the voice changes. The combo index matches the order in which
        ' voices were listed.
        myTTS.StopSpeak()
        myTTS.SelectVoiceByIdx(comboSpeech.SelectedIndex)
    End Sub

    Private Sub tbContent_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles tbContent.GotFocus
        ' Passes the form's window handle to SystemCtrl.FixIME. The box switch happens only when
        ' the engine reports SRSEDone, so focusing tbContent mid-speech keeps the highlighting on
        ' the box being read.
        SystemCtrl.FixIME(Me.Handle.ToInt32())
        If myTTS.TTS.Status.RunningState = SpeechRunState.SRSEDone Then currentTextbox = tbContent
    End Sub

    ''' <summary>
    ''' Copies the current control values into config and saves them; the constructor, the Load
    ''' handler and CreateBar read them back at the next start.
    ''' </summary>
    Private Sub Main_Closing() Handles MyBase.Closing
        config.Parler_TransSelectedIdx = comboLanguage.SelectedIndex
        config.Parler_Speed = trackSpeed.Value
        config.Parler_Vol = trackVol.Value
        config.Parler_Bound = Me.Bounds
        config.Parler_SplitterDistance = SplitContainer1.SplitterDistance
        ' The voice id is stored only when a voice is selected; otherwise the previously saved id
        ' is kept.
        If Not (comboSpeech.Items.Count = 0) And Not (comboSpeech.SelectedIndex = -1) Then
            config.Parler_TTSModeID = CType(Me.TTSList(comboSpeech.SelectedIndex), TTSListItem).ModeId
        End If
        Configuration_Reciter.SaveConfiguration(config)
    End Sub

    Private Sub trackVol_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles trackVol.ValueChanged
        myTTS.TTS.Volume = trackVol.Value + 100
    End Sub

    Private Sub tbContent_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles tbContent.MouseDown
        ' A right click on an unfocused tbContent selects all its text, so the context menu's
        ' copy, cut and speak act on the whole text.
        If tbContent.Focused = False AndAlso e.Button = Windows.Forms.MouseButtons.Right Then
            tbContent.SelectAll()
        End If
    End Sub

    Private Sub tbTrans_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles tbTrans.GotFocus
        If myTTS.TTS.Status.RunningState = SpeechRunState.SRSEDone Then currentTextbox = tbTrans
    End Sub

    Private Sub TextBox_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles tbTrans.KeyUp, tbContent.KeyUp
        ' Ctrl+A selects all text in whichever of the two boxes raised the key event.
        If e.Modifiers = Keys.Control AndAlso e.KeyCode = Keys.A Then CType(sender, TextBox).SelectAll()
    End Sub

End Class
