' Shows a borderless strip window that scrolls dictionary words for review, with buttons for
' stepping, pausing, adding a word to a study list and changing settings. CreateBar loads the
' shared config, builds the tool strip and its right-click menu, and places the scrolling word
' control inside the strip. The menu and the strip use one click handler, which picks an action by
' the clicked item's Name. The settings dialog writes its choices back into the same config and
' then refreshes the word control. Closing the form saves position, width and the current line.
' CreateBar must run before Load and Closing, because both use the strip and word control it
' creates.
Imports System.IO
Imports Peldatia.FrDataBase
Public Class Reciter
    ''' <summary>
    ''' Class-style flag that CreateParams ORs in to give the window a drop shadow.
    ''' </summary>
    Private Const CS_DROPSHADOW = &H20000

    ''' <summary>
    ''' One config instance is shared by the whole form: CreateBar fills it, ctrlScrollWord receives
    ''' it, the settings dialog edits it, and Closing writes it back.
    ''' </summary>
    Private config As New Configuration_Reciter

    Sub New()
        ' Resources are initialized first so the later GetText and GetImage calls in CreateBar can
        ' find their text and images.
        FrResource.Initialize()
        InitializeComponent()
    End Sub

    Protected Overrides ReadOnly Property CreateParams() As CreateParams
        Get
            Dim cp As CreateParams = MyBase.CreateParams
            ' The comparison is strict, so version 5.1 gets no shadow, while 6.1 gets one.
            If Environment.OSVersion.Version > New Version(5, 1) Then
                cp.ClassStyle = cp.ClassStyle Or CS_DROPSHADOW      '应用阴影效果
            End If
            Return cp
        End Get
    End Property

    Private Sub SizeMouseEnter(ByVal sender As Object, ByVal e As EventArgs)
        ' Together with SizeMouseLeave, this shows a horizontal-resize cursor only while the
        ' pointer is over the resize separator.
        Me.Cursor = Cursors.SizeWE
    End Sub
    Private Sub SizeMouseLeave(ByVal sender As Object, ByVal e As EventArgs)
        Me.Cursor = Cursors.Arrow
    End Sub
    Private Sub SizeMouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        SystemCtrl.ReleaseCapture()
        ' Sends message &HA1 with code 11 to the form's own handle, which turns a press on the
        ' separator into a resize drag; Panel_MouseDown sends the same message with code 2 to move
        ' the form instead.
        SystemCtrl.SendMessage(Me.Handle.ToInt32(), &HA1, 11, 0)
    End Sub
    '创建工具栏
    Private Sub CreateBar()
        '向注册表中写默写窗体的类名，主要用于Frkey.dll中的窗体识别
        SystemCtrl.RegWriteData_User("Software\Francophonie\Dehelper\Miscellaneous", "ReviewForm", SystemCtrl.GetWindowClass(Me.Handle.ToInt32()))
        ' Config is loaded before ctrlScrollWord is built with it and before Rev_Width and
        ' Rev_Location are read at the end of this method.
        Configuration_Reciter.LoadConfiguration(config)
        Bar = New ToolStrip
        Bar.SuspendLayout()
        popMenu = New ContextMenuStrip '右键弹出菜单
        Bar.ContextMenuStrip = popMenu
        Bar.AutoSize = False
        Bar.BackgroundImage = FrResource.GetImage("rev_Toolbar.png") '工具栏背景图片

        ' The menu and the strip share one handler, so a menu item and a button with the same Name
        ' run the same action.
        AddHandler popMenu.ItemClicked, AddressOf ToolBar_ItemClick
        AddHandler Bar.ItemClicked, AddressOf ToolBar_ItemClick
        AddHandler Bar.SizeChanged, AddressOf BarSizeChanged
        AddHandler Bar.MouseEnter, AddressOf BarMouseEnter

        Bar.GripStyle = ToolStripGripStyle.Hidden

        ' The fourth argument is the item Name that ToolBar_ItemClick switches on. Some names
        ' exist only in the menu, such as btnAbout, btnRunPeldatia and btnRunScreenKey, and
        ' btnPause exists only on the strip.
        popMenu.Items.Add(New ToolStripMenuItem(FrResource.GetText("Reciter.btnPre"), Nothing, Nothing, "btnBackward"))
        popMenu.Items.Add(New ToolStripMenuItem(FrResource.GetText("Reciter.btnNext"), Nothing, Nothing, "btnForward"))
        popMenu.Items.Add(New ToolStripSeparator)
        popMenu.Items.Add(New ToolStripMenuItem(FrResource.GetText("Reciter.btnAddStudy"), Nothing, Nothing, "btnAddWordList"))
        popMenu.Items.Add(New ToolStripMenuItem(FrResource.GetText("Reciter.btnView"), Nothing, Nothing, "btnRunPeldatia"))
        popMenu.Items.Add(New ToolStripMenuItem(FrResource.GetText("FrmMain.btnKeyToolBar"), Nothing, Nothing, "btnRunScreenKey"))
        popMenu.Items.Add(New ToolStripSeparator)
        popMenu.Items.Add(New ToolStripMenuItem(FrResource.GetText("btnSet"), Nothing, Nothing, "btnSetting"))
        popMenu.Items.Add(New ToolStripMenuItem(FrResource.GetText("FrmMain.btnAbout"), Nothing, Nothing, "btnAbout"))
        popMenu.Items.Add(New ToolStripMenuItem(FrResource.GetText("Reciter.btnExit"), Nothing, Nothing, "btnClose"))

        Dim ToolBtn As New ToolStripButton(Nothing, Nothing, Nothing, "btnSetting")
        ToolBtn.Image = FrResource.GetImage("rev_Setting.png")
        ToolBtn.ToolTipText = FrResource.GetText("btnSet")
        Bar.Items.Add(ToolBtn)

        ToolBtn = New ToolStripButton(Nothing, Nothing, Nothing, "btnAddWordList")
        ToolBtn.Image = FrResource.GetImage("rev_AddWordList.png")
        ToolBtn.ToolTipText = FrResource.GetText("Reciter.btnAddStudy")
        Bar.Items.Add(ToolBtn)

        ToolBtn = New ToolStripButton(Nothing, Nothing, Nothing, "btnBackward")
        ToolBtn.Image = FrResource.GetImage("rev_backward.png")
        ToolBtn.ToolTipText = FrResource.GetText("Reciter.btnPre")
        Bar.Items.Add(ToolBtn)

        ToolBtn = New ToolStripButton(Nothing, Nothing, Nothing, "btnForward")
        ToolBtn.Image = FrResource.GetImage("rev_forward.png")
        ToolBtn.ToolTipText = FrResource.GetText("Reciter.btnNext")
        Bar.Items.Add(ToolBtn)

        ' The handler toggles this button's Checked state to track pause, so it must stay a
        ' ToolStripButton.
        ToolBtn = New ToolStripButton(Nothing, Nothing, Nothing, "btnPause")
        ToolBtn.Image = FrResource.GetImage("player_pause16.png")
        ToolBtn.ToolTipText = FrResource.GetText("Parler.btnPause")
        Bar.Items.Add(ToolBtn)

        Bar.Items.Add(New ToolStripSeparator)


        ScrollWord = New ctrlScrollWord(config)
        ScrollContainer = New ToolStripControlHost(ScrollWord)
        ' AutoSize is off so that BarSizeChanged can set the word area's width from the form
        ' width.
        ScrollContainer.AutoSize = False
        Bar.Items.Add(ScrollContainer)


        ' This right-aligned separator acts as the resize grip; its three mouse handlers give it
        ' the resize cursor and start the drag.
        Dim SizeBtn As New ToolStripSeparator
        SizeBtn.ToolTipText = FrResource.GetText("Reciter.btnResize")
        SizeBtn.Alignment = ToolStripItemAlignment.Right

        AddHandler SizeBtn.MouseEnter, AddressOf SizeMouseEnter
        AddHandler SizeBtn.MouseLeave, AddressOf SizeMouseLeave
        AddHandler SizeBtn.MouseDown, AddressOf SizeMouseDown
        Bar.Items.Add(SizeBtn)

        Bar.Items.Add(New ToolStripSeparator)
        ToolBtn = New ToolStripButton("X", Nothing, Nothing, "btnClose")
        ToolBtn.Alignment = ToolStripItemAlignment.Right
        ToolBtn.ToolTipText = FrResource.GetText("Reciter.btnExit")
        Bar.Items.Add(ToolBtn) 'close

        PanelLeft = New Panel
        PanelRight = New Panel
        AddHandler PanelRight.MouseEnter, AddressOf Panel_MouseEnter
        ' The left panel is the move handle, and its mouse-down starts a drag of the whole form.
        AddHandler PanelLeft.MouseDown, AddressOf Panel_MouseDown
        PanelLeft.Cursor = Cursors.SizeAll
        PanelLeft.Size = New Size(8, 24)
        PanelLeft.BackgroundImageLayout = ImageLayout.None
        PanelLeft.BackgroundImage = FrResource.GetImage("Frkey.Handler.png")
        PanelRight.Location = New Point(9, 0)
        PanelRight.Controls.Add(Bar)
        PanelLeft.Dock = DockStyle.Left
        PanelRight.Dock = DockStyle.Fill
        Me.Controls.Add(PanelRight)
        Me.Controls.Add(PanelLeft)
        ' The default width is the strip's preferred width plus 38 at a fixed height of 24. A
        ' saved Rev_Width of 0, as on a first run, keeps this computed width.
        Me.Size = New Size(Bar.PreferredSize.Width + 38, 24)
        If config.Rev_Width > 0 Then Me.Width = config.Rev_Width

        ' The start position must be Manual, or the saved Rev_Location would not be applied.
        Me.StartPosition = FormStartPosition.Manual
        Me.Location = config.Rev_Location
        Me.Bar.ResumeLayout()
    End Sub
    Private Sub Panel_MouseEnter(ByVal sender As Object, ByVal e As EventArgs)
        Me.Opacity = 1
        Bar.Focus()
    End Sub
    Private Sub Panel_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        SystemCtrl.ReleaseCapture()
        SystemCtrl.SendMessage(Me.Handle.ToInt32(), &HA1, 2, 0)
    End Sub

    '窗口大小改变
    Private Sub PanelSize_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        SystemCtrl.ReleaseCapture()
        SystemCtrl.SendMessage(Me.Handle.ToInt32(), &HA1, 11, 0)
    End Sub

    '程序关闭
    Private Sub Reciter_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' The current line, position and width are copied into config before it is saved, so the
        ' next CreateBar restores them.
        config.Rev_LastViewedline = ScrollWord.currentLine
        config.Rev_Location = Me.Location
        config.Rev_Width = Me.Width
        Configuration_Reciter.SaveConfiguration(config)
    End Sub

    '显示设置对话框
    Private Sub Display_Config_Window()
        Dim SettingWnd As New Recite_Setting
        With SettingWnd
            '设置窗体上各个控件的初始显示值
            .lbInfo.Text = config.Rev_CurrentDicInfo
            ' Rev_SortType is used directly as a list index, so it must be within the range of the
            ' dialog's sort entries.
            .cbSortType.SelectedIndex = config.Rev_SortType
            .cbBeginWord.Text = config.Rev_BeginLine
            .cbEndWord.Text = config.Rev_EndLine
            .cbFile.Text = config.Rev_CurrentDicName
            ' Scroll method 0 maps to Radio1 and any other value to Radio2; on OK it is saved back
            ' as only 0 or 1.
            If config.Rev_ScrollMethod = 0 Then
                .Radio1.Checked = True
            Else
                .Radio2.Checked = True
            End If
            .cbSpeech.Checked = config.Rev_ReadWord
            .TrackBarSpeed.Value = config.Rev_ScrollSpeed

            '显示对话框,单击确定后,保存设置
            If .ShowDialog() = Windows.Forms.DialogResult.OK Then
                ' The dictionary choice changes only when an entry is selected and its text is not
                ' empty, so cancelling a file choice keeps the old dictionary.
                If Not (.cbFile.SelectedIndex = -1 OrElse .cbFile.Text = "") Then
                    config.Rev_CurrentDicType = .cbFile.SelectedIndex
                    config.Rev_CurrentDicInfo = .lbInfo.Text
                    config.Rev_CurrentDicName = .cbFile.Text
                End If
                '只有在起始单词和终止单词有变化时设重新开始复习
                If Not (config.Rev_BeginLine = CStr(.cbBeginWord.SelectedItem) _
                    AndAlso config.Rev_EndLine = CStr(.cbEndWord.SelectedItem)) Then
                    config.Rev_BeginLine = .cbBeginWord.Text
                    config.Rev_EndLine = .cbEndWord.Text
                    config.Rev_LastViewedline = config.Rev_BeginLine
                End If
                config.Rev_SortType = .cbSortType.SelectedIndex
                If .Radio1.Checked Then
                    config.Rev_ScrollMethod = 0
                Else
                    config.Rev_ScrollMethod = 1
                End If
                config.Rev_ScrollSpeed = .TrackBarSpeed.Value
                config.Rev_ReadWord = .cbSpeech.Checked
                ' The value is 200 minus the speed, so a speed of 50 gives 150 and a higher speed
                ' gives a smaller value.
                ScrollWord.t.Interval = 200 - config.Rev_ScrollSpeed
                ' The refresh runs after every config field is updated, so the control reads the
                ' new settings.
                ScrollWord.RefreshDic()
            End If
        End With
        SettingWnd.Dispose()
    End Sub

    '工具栏上的菜单的单击事件
    Private Sub ToolBar_ItemClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.ToolStripItemClickedEventArgs)
        Dim tbBtn As ToolStripItem = e.ClickedItem
        ' The action is chosen by the item's Name, not by its text, so translated captions do not
        ' affect it.
        Select Case tbBtn.Name
            Case "btnBackward" '前一个
                ScrollWord.goBackWard()
            Case "btnForward" '后一个
                ScrollWord.goForward()
            Case "btnPause" '暂停
                Dim cmd As ToolStripButton = CType(tbBtn, ToolStripButton)
                cmd.Checked = Not cmd.Checked
                ' A checked button means paused: the first click suspends scrolling and the second
                ' resumes it.
                If cmd.Checked Then
                    ScrollWord.SuspendScroll(False)
                Else
                    ScrollWord.ResumeScroll(False)
                End If
            Case "btnClose" 'exit
                Me.Close()
            Case "btnSetting"
                Display_Config_Window()
            Case "btnAbout"
                Dim newForm As New frmAbout("")
                newForm.ShowDialog()
                newForm.Dispose()
            Case "btnRunPeldatia"
                SystemCtrl.SearchInPeldatia(ScrollWord.currentWord)
            Case "btnRunScreenKey"
                SystemCtrl.ShellStart("Peldatia.FrKey.exe")
            Case "btnAddWordList"
                ' A registry flag is set before the file is appended, marking that the review
                ' window has added words.
                SystemCtrl.RegWriteData_User("Software\Francophonie\Dehelper\Miscellaneous", "WordList_RevAdded", "1")
                Try
                    ' The file is opened in append mode and gets one line per click in the form
                    ' word@explanation, so clicking twice on the same word writes it twice.
                    Dim myWriter As New StreamWriter(FrDBConstants.myUserAppDataPath & "\RevWLTmp.dic", True)
                    myWriter.WriteLine(ScrollWord.currentWord & "@" & ScrollWord.currentExp)
                    myWriter.Close()
                Finally
                End Try
        End Select
    End Sub

    Private Sub BarSizeChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' The word area gets the form width minus 170 for the buttons and grip, so a 600-pixel
        ' form gives a 430-pixel word area.
        ScrollContainer.Width = Me.Width - 170
        Bar.PerformLayout()
    End Sub

    Private Sub Reciter_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        ' Under Mono the strip places its hosted control only once the window exists, and the
        ' control's label appears only when the control is shown again after that.
        BarSizeChanged(Bar, e)
        ScrollWord.Hide()
        ScrollWord.Show()
    End Sub

    Private Sub BarMouseEnter(ByVal sender As Object, ByVal e As EventArgs)
        ' Focus moves to the strip when the pointer enters it, so it reacts to the first click
        ' without needing an extra click to activate it.
        Bar.Focus()
    End Sub
End Class
