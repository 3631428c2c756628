Imports RecitingStrip = Peldatia.Reciter.Reciter

''' <summary>
''' The word review strip, built and used as the program and its user do.
''' </summary>
Public Class ReciterTests
    Implements IDisposable
    ''' <summary>
    ''' Every test reads and writes this one word file in the temp folder, so nothing a test does to
    ''' it can be left for the next test once the constructor has rewritten it.
    ''' </summary>
    Private Shared ReadOnly RevFile As String = IO.Path.Combine(IO.Path.GetTempPath, "reciter-test.rev")

    ''' <summary>
    ''' xUnit builds a new instance for each test, so this runs before every test: resources are set
    ''' up and the word file is reset.
    ''' </summary>
    Public Sub New()
        FrResource.Initialize()
        ' The header line comes first, then four word@explanation lines in alphabetical order.
        ' LoadWordList turns the header's first field into the encrypted flag ("0" gives False),
        ' and the settings dialog shows its middle field as the file's description.
        IO.File.WriteAllLines(RevFile, {"0@sample words@x", "aimer@爱", "bonjour@你好", "finir@完成", "zèbre@斑马"})
    End Sub

    ''' <summary>Saves the settings the strip starts with.</summary>
    Private Shared Sub Settings(ByVal dicType As Integer, Optional ByVal begin As String = "A", Optional ByVal [end] As String = "Z",
                                Optional ByVal method As Integer = 0, Optional ByVal last As String = Nothing, Optional ByVal sort As Integer = 0)
        ' The strip reads its settings from the saved configuration, so Settings must run before
        ' Start. The speed is fixed at 150; the settings-dialog test shows that the dialog's speed
        ' value becomes the scroll timer's Interval.
        Configuration_Reciter.SaveConfiguration(New Configuration_Reciter With {
            .Rev_CurrentDicType = dicType, .Rev_CurrentDicName = RevFile, .Rev_BeginLine = begin, .Rev_EndLine = [end],
            .Rev_ScrollMethod = method, .Rev_LastViewedline = last, .Rev_ScrollSpeed = 150, .Rev_SortType = sort})
    End Sub

    ''' <summary>
    ''' Holds every strip a test started, so Dispose can reach each scroll control even after the
    ''' test's Using block has disposed the form.
    ''' </summary>
    Private ReadOnly strips As New List(Of RecitingStrip)

    ''' <summary>A new strip, shown. Its scrolling control is disposed after the test (Mono leaves it running).</summary>
    Private Function Start() As RecitingStrip
        Dim f As New RecitingStrip
        strips.Add(f)
        f.Show()
        Return f
    End Function

    ''' <summary>
    ''' Runs after each test. Each scroll control is fetched through its form's private field and
    ''' disposed before the form; forms a Using block already disposed are disposed again here.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        For Each f As RecitingStrip In strips
            Scroll(f).Dispose()
            f.Dispose()
        Next
    End Sub

    ''' <summary>
    ''' The tests assert on the control's label, word list and timer, which are only reachable
    ''' through the strip's private _ScrollWord field.
    ''' </summary>
    Private Shared Function Scroll(ByVal f As RecitingStrip) As ctrlScrollWord
        Return UiDriver.Field(Of ctrlScrollWord)(f, "_ScrollWord")
    End Function

    ''' <summary>
    ''' Looks the name up on the Bar toolstrip and falls back to popMenu. It then calls the strip's
    ''' ToolBar_ItemClick handler directly with the item's owner as sender, so no mouse input or
    ''' open menu is needed.
    ''' </summary>
    Private Shared Sub Click(ByVal f As RecitingStrip, ByVal name As String)
        Dim item As ToolStripItem = UiDriver.Field(Of ToolStrip)(f, "Bar").Items(name)
        If item Is Nothing Then item = UiDriver.Field(Of ContextMenuStrip)(f, "popMenu").Items(name)
        UiDriver.Invoke(f, "ToolBar_ItemClick", item.Owner, New ToolStripItemClickedEventArgs(item))
    End Sub

    ''' <summary>
    ''' Pumps messages until the first label equals the text exactly, giving up at a limit of 10.
    ''' Lines read as four spaces, the word, " ： " and the explanation, and the expected strings
    ''' below follow that form.
    ''' </summary>
    Private Shared Function Shows(ByVal f As RecitingStrip, ByVal text As String) As Boolean
        Return UiDriver.Pump(Function() Scroll(f).WordLb1.Text = text, 10)
    End Function

    <Fact>
    Public Sub ReviewsAWordFileFromTheLastViewedLine()
        ' The range B to F leaves out aimer and zèbre, so the list holds bonjour and finir.
        ' Because bonjour is the last viewed line, scrolling starts from it rather than from the
        ' first word.
        Settings(4, "B", "F", last:="bonjour@你好")
        Using f As RecitingStrip = Start()
            Assert.True(Shows(f, "    bonjour ： 你好"))
            Assert.True(Shows(f, "    finir ： 完成"))
            ' After finir has been shown, the list still holds only the two words in range.
            Assert.Equal({"bonjour", "finir"}, Scroll(f).WordList.Select(Function(w) w.Word).ToArray)
        End Using
    End Sub

    <Fact>
    Public Sub WordThenExplanationMode()
        ' Scroll method 1 shows a word alone first and then, on a later step, the same word with
        ' its explanation. Shows waits through earlier words, so these two asserts find bonjour's
        ' two steps in that order.
        Settings(4, method:=1)
        Using f As RecitingStrip = Start()
            Assert.True(Shows(f, "    bonjour"))
            Assert.True(Shows(f, "    bonjour ： 你好"))
        End Using
    End Sub

    <Fact>
    Public Sub NothingInRangeShowsThePlaceholderAndAnEmptyFileTheErrorDialog()
        ' No word in the file falls in X to Y, so the strip shows the placeholder line with an
        ' empty word.
        Settings(4, "X", "Y")
        Using f As RecitingStrip = Start()
            Assert.True(Shows(f, "     ： 没有指定范围内的单词"))
        End Using
        ' The emptied file has no header either. The strip still shows the placeholder, and the
        ' UiDriver records exactly one dialog, frmErrorReporter.
        IO.File.WriteAllText(RevFile, "")
        Settings(4)
        Using ui As New UiDriver, f As RecitingStrip = Start()
            Assert.True(Shows(f, "     ： 没有指定范围内的单词"))
            Assert.Equal({"frmErrorReporter"}, ui.Dialogs.ToArray)
        End Using
    End Sub

    <Fact>
    Public Sub ReviewsTheStudyListsWithTheirExplanations()
        ' Deleting the study database leaves only the entries added below in the study list.
        IO.File.Delete(FrDBConstants.myUserAppDataPath & "/study.db")
        Dim store As New CustomizeSQL
        Dim idx As DBIndex = Nothing
        ' maison's index comes from the main dictionary and is added to the study list with rating
        ' 3.
        Using libs As New DicLibsWindows(Nothing, True)
            libs.MainDataBase.GetDicIdx("maison", False, idx)
        End Using
        store.AddStudyListItem(idx, 3, store.CurrentDefaultStudyCategory)
        ' The conjugated form "finîmes" is looked up in the conjugation table. Its record type is
        ' set to 3 before it is added with rating 1, and the strip later explains it with its
        ' tense and person line.
        Dim cg As New ConjugaisonFetchPC(FrDBConstants.ApplicationPath & "\dic\cg.bin", Nothing)
        Dim verb As DBIndex = cg.FindCG("finîmes")
        verb.RecordType = CType(3, DBEnums.RecordItem_TYPE)
        store.AddStudyListItem(verb, 1, store.CurrentDefaultStudyCategory)
        store.AddCusWord("mot", "单词")
        ' Dic type 0 reviews the study list. With the range F to M and sort 1, the order is
        ' finimes then maison; the verb appears without its accent, as its index key.
        Settings(0, "F", "M", sort:=1)
        Using f As RecitingStrip = Start()
            ' Only the start of the line is fixed here, because the verb's explanation is a long
            ' conjugation line that is checked separately below.
            Assert.True(UiDriver.Pump(Function() Scroll(f).WordLb1.Text.StartsWith("    finimes ： ")))
            Assert.Equal({"finimes", "maison"}, Scroll(f).WordList.Select(Function(w) w.Word).ToArray)
            ' Exp(False) gives maison's FC text from the sample dictionary, without the phon
            ' element.
            Assert.Equal("n.f. 房子，住宅", Scroll(f).WordList(1).Exp(False))
            Dim cgLine As String = Scroll(f).WordList(0).Exp(False)
            Assert.Contains("Indicatif Passé Simple", cgLine)
            Assert.Contains("Nous finîmes", cgLine)
        End Using
        ' Dic type 1 reviews the custom words. The range M to M holds only mot, which was added
        ' above.
        Settings(1, "M", "M")
        Using f As RecitingStrip = Start()
            Assert.True(Shows(f, "    mot ： 单词"))
        End Using
    End Sub

    <Fact>
    Public Sub BackForwardPauseAndHover()
        ' With the default range A to Z and method 0, the strip starts at aimer.
        Settings(4)
        Using f As RecitingStrip = Start()
            Dim sw As ctrlScrollWord = Scroll(f)
            Assert.True(Shows(f, "    aimer ： 爱"))
            ' Forward and Backward change the label at once, so it is compared without pumping.
            ' After two Backward clicks from bonjour, the label is on aimer again.
            Click(f, "btnForward")
            Assert.Equal("    bonjour ： 你好", sw.WordLb1.Text)
            Click(f, "btnBackward")
            Click(f, "btnBackward")
            Assert.Equal("    aimer ： 爱", sw.WordLb1.Text)
            Click(f, "btnPause")
            ' Pause stops the scroll timer.
            Assert.False(sw.t.Enabled)
            ' CurrentIdx is a shared field. Setting it to 3, the last of the four words, makes the
            ' next Forward wrap round to aimer, and the one after that move on to bonjour.
            ctrlScrollWord.CurrentIdx = 3
            Click(f, "btnForward")
            Assert.Equal("    aimer ： 爱", sw.WordLb1.Text)
            Click(f, "btnForward")
            Assert.Equal("    bonjour ： 你好", sw.WordLb1.Text)
            ' While the strip is paused, the mouse leaving the control does not restart the timer.
            UiDriver.Invoke(sw, "ctrlScrollWord_MouseLeave", sw, EventArgs.Empty)
            Assert.False(sw.t.Enabled)
            ' Pause is a toggle: a second click starts the timer again.
            Click(f, "btnPause")
            Assert.True(sw.t.Enabled)
            ' While the strip is running, hovering over the word label stops the timer and leaving
            ' it starts the timer again. The sender is the label, not the control.
            UiDriver.Invoke(sw, "ctrlScrollWord_MouseEnter", sw.WordLb1, EventArgs.Empty)
            Assert.False(sw.t.Enabled)
            UiDriver.Invoke(sw, "ctrlScrollWord_MouseLeave", sw.WordLb1, EventArgs.Empty)
            Assert.True(sw.t.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub SettingsDialogAppliesOnOkAndIsKeptOnClose()
        Settings(4)
        Dim dialogSeen As Boolean
        Using ui As New UiDriver, f As RecitingStrip = Start()
            Assert.True(Shows(f, "    aimer ： 爱"))
            ' OnDialog runs against the settings dialog the strip opens. dialogSeen proves that
            ' end index 2 is "F", TrackBarSpeed becomes the timer interval, and Radio2 is the
            ' scroll method that reopens as 1.
            ui.OnDialog = Sub(d)
                              Dim s As Peldatia.Reciter.Recite_Setting = CType(d, Peldatia.Reciter.Recite_Setting)
                              s.cbBeginWord.SelectedIndex = 5
                              s.cbEndWord.SelectedIndex = 2
                              dialogSeen = s.cbEndWord.Text = "F"
                              s.TrackBarSpeed.Value = 100
                              s.Radio2.Checked = True
                          End Sub
            Click(f, "btnSetting")
            Assert.True(dialogSeen)
            Dim config As Configuration_Reciter = UiDriver.Field(Of Configuration_Reciter)(f, "config")
            Assert.Equal(100, Scroll(f).t.Interval)
            ' On OK the word list is rebuilt from the new range, and only finir lies in F to F.
            Assert.Equal({"finir"}, Scroll(f).WordList.Select(Function(w) w.Word).ToArray)
            ' Cancel discards the change: the slider moves to 10 but the interval stays 100.
            ui.OnDialog = Sub(d) CType(d, Peldatia.Reciter.Recite_Setting).TrackBarSpeed.Value = 10
            ui.Answer = DialogResult.Cancel
            Click(f, "btnSetting")
            Assert.Equal(100, Scroll(f).t.Interval)
            ' The position and width set before Close are kept, and the next strip opens with them
            ' and with the range and method from the OK above.
            f.Location = New Point(30, 40)
            f.Width = 500
            f.Close()
        End Using
        Using f As RecitingStrip = Start()
            Assert.Equal(New Point(30, 40), f.Location)
            Assert.Equal(500, f.Width)
            Dim config As Configuration_Reciter = UiDriver.Field(Of Configuration_Reciter)(f, "config")
            Assert.Equal({"F", "F", 1}, New Object() {config.Rev_BeginLine, config.Rev_EndLine, config.Rev_ScrollMethod})
        End Using
    End Sub

    <Fact>
    Public Sub SettingsDialogBrowsesForAWordFileAtTheLastEntry()
        ' Entry 4 of cbFile is its last entry and browses for a file. The UiDriver answers the
        ' file dialog with RevFile, and the info label then shows the header's description while
        ' the sort choice is disabled for a word file.
        Using ui As New UiDriver, s As New Peldatia.Reciter.Recite_Setting
            ui.FileName = RevFile
            s.Show()
            s.cbFile.SelectedIndex = 4
            Assert.True(UiDriver.Pump(Function() s.cbFile.Text = RevFile))
            Assert.Equal("词库内容： sample words", s.lbInfo.Text)
            Assert.False(s.cbSortType.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub SpeaksEachWordWithTheSettingsVoice()
        ' Speech rate and volume come from the main program's Configuration, not the reciter's. A
        ' volume of -40 is checked below as 60 on the voice, which is 100 + (-40); the rate of 4
        ' passes through unchanged.
        Dim main As New Configuration With {.Speak_SpeechSpeed = 4, .Speak_Volume = -40}
        Configuration.SaveConfiguration(main)
        Settings(4)
        Dim config As Configuration_Reciter = Nothing
        ' Rev_ReadWord is turned on by loading, changing and saving the configuration, so the
        ' other values Settings wrote are kept.
        Configuration_Reciter.LoadConfiguration(config)
        config.Rev_ReadWord = True
        Configuration_Reciter.SaveConfiguration(config)
        Using f As RecitingStrip = Start()
            Assert.True(Shows(f, "    aimer ： 爱"))
            Dim speech As SpeechClass = UiDriver.Field(Of SpeechClass)(Scroll(f), "Speech")
            Assert.EndsWith("ESTTS", speech.TTS.Voice.Id)
            Assert.Equal({4, 60}, {speech.TTS.Rate, speech.TTS.Volume})
            Assert.True(UiDriver.Pump(Function() speech.Speaking))
        End Using
    End Sub

    <Fact>
    Public Sub AddWordLookUpKeyBarAboutAndClose()
        Settings(4)
        ' Added words go to RevWLTmp.dic. Deleting it first means two clicks leave exactly two
        ' lines, and the same word is written twice.
        Dim list As String = FrDBConstants.myUserAppDataPath & "/RevWLTmp.dic"
        IO.File.Delete(list)
        Using ui As New UiDriver, f As RecitingStrip = Start()
            Assert.True(Shows(f, "    aimer ： 爱"))
            ' Stopping the timer keeps aimer as the current word while the buttons act on it.
            Scroll(f).t.Stop()
            Click(f, "btnAddWordList")
            Click(f, "btnAddWordList")
            Assert.Equal({"aimer@爱", "aimer@爱"}, IO.File.ReadAllLines(list))
            Assert.Equal("1", SystemCtrl.RegReadData_User("Software\Francophonie\Dehelper\Miscellaneous", "WordList_RevAdded", Nothing))
            ' btnRunPeldatia writes the current word to the rev_request registry value. Clicking
            ' the word label later does the same for bonjour, the word current by then.
            Click(f, "btnRunPeldatia")
            Assert.Equal("aimer", SystemCtrl.RegReadData_User("Software\Francophonie\Eshelper\Miscellaneous", "rev_request", Nothing))
            Click(f, "btnForward")
            UiDriver.Invoke(Scroll(f), "WordLb1_Click", Scroll(f).WordLb1, EventArgs.Empty)
            Assert.Equal("bonjour", SystemCtrl.RegReadData_User("Software\Francophonie\Eshelper\Miscellaneous", "rev_request", Nothing))
            ' The IDs of key-bar processes already running are recorded, so the process started by
            ' btnRunScreenKey can be told apart. Afterwards every matching process is killed.
            Dim before() As Integer = KeyBars.Select(Function(p) p.Id).ToArray
            Click(f, "btnRunScreenKey")
            Assert.True(UiDriver.Pump(Function() KeyBars.Any(Function(p) Not before.Contains(p.Id))))
            For Each p As Process In KeyBars
                p.Kill()
            Next
            Click(f, "btnAbout")
            Assert.Equal({"frmAbout"}, ui.Dialogs.ToArray)
            Click(f, "btnClose")
            ' btnClose leaves the strip hidden.
            Assert.False(f.Visible)
        End Using
    End Sub

    ''' <summary>
    ''' Matches processes by the text of /proc/&lt;id&gt;/cmdline, so this only finds processes
    ''' where that Linux file exists. Processes whose file cannot be read are skipped through the
    ''' Catch.
    ''' </summary>
    Private Shared Function KeyBars() As Process()
        Return Process.GetProcesses.Where(Function(p)
                                              Try
                                                  Return IO.File.ReadAllText("/proc/" & p.Id & "/cmdline").Contains("Peldatia.FrKey.exe")
                                              Catch
                                                  Return False
                                              End Try
                                          End Function).ToArray
    End Function
End Class

''' <summary>
''' The rules the strip rests on.
''' </summary>
Public Class ReciterRulesTests
    ''' <summary>
    ''' LoadWordList reads only the header line. It sets the encrypted flag on the configuration
    ''' given to the control and leaves the reader on the first word line, unchanged; a missing file
    ''' returns False.
    ''' </summary>
    <Fact>
    Public Sub EncryptedHeaderIsReadWithoutDecoding()
        Dim file As String = IO.Path.GetTempFileName
        Dim config As New Configuration_Reciter
        Dim sw As New ctrlScrollWord(config)
        Dim sr As IO.StreamReader = Nothing
        ' Both flag values are run against the same configuration, so the "0" pass shows that the
        ' flag is cleared and not only set.
        For Each flag As String In {"1", "0"}
            IO.File.WriteAllLines(file, {flag & "@words@x", "mot@xyz"})
            Assert.True(sw.LoadWordList(file, sr))
            Assert.Equal(flag = "1", config.Rev_CuttentDicEncrypted)
            Assert.Equal("mot@xyz", sr.ReadLine)
            sr.Close()
        Next
        Assert.False(sw.LoadWordList(file & ".missing", sr))
    End Sub

    <Fact>
    Public Sub IndexOrderIsTheAccentFreeOrdinalOrder()
        ' MyCompare ignores case and accents, so "Été" equals "ete", and Nothing sorts before any
        ' string. RemoveAccentForIdx lowercases and strips accents but keeps the apostrophe,
        ' spaces, digits and punctuation.
        Assert.Equal(0, IndexOprt.MyCompare("Été", "ete"))
        Assert.True(IndexOprt.MyCompare("aimer", "bonjour") < 0)
        Assert.True(IndexOprt.MyCompare(Nothing, "a") < 0)
        Assert.Equal("l'ete #1 !", IndexOprt.RemoveAccentForIdx("L'Été #1 !"))
    End Sub
End Class
