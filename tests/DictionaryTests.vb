''' <summary>
''' Dictionary reading, conjugation and the text helpers, called as the main program calls them.
''' </summary>
Public Class DictionaryTests
    ''' <summary>
    ''' Shared by the tests that open the installed conjugation file cg.bin.
    ''' </summary>
    Private Shared ReadOnly Dic As String = FrDBConstants.ApplicationPath & "\dic\"

    Public Sub New()
        FrResource.Initialize()
    End Sub

    <Fact>
    Public Sub LookUpByWordAndByRecordId()
        Using libs As New DicLibsWindows(Nothing, True)
            Dim idx As DBIndex = Nothing
            ' The lookup ignores case and accents: "Maison" finds "maison" and, further down,
            ' "ETE" finds "été". A word absent from the dictionary, such as "maisonnette", returns
            ' False.
            Assert.True(libs.MainDataBase.GetDicIdx("Maison", False, idx))
            Assert.Equal("maison", idx.Word)
            Assert.Equal(1, idx.LibID)
            Assert.Equal("n.f. 房子，住宅", libs.GetExplainSimplify(idx))
            Assert.Equal("maison", libs.GetDicIdx(idx.RecordId, 1).Word)
            Assert.False(libs.MainDataBase.GetDicIdx("maisonnette", False, idx))
            Assert.True(libs.MainDataBase.GetDicIdx("ETE", False, idx))
            Assert.Equal("été", idx.Word)
            ' A record id past the end of library 1 gives an index whose simplified explanation is
            ' Nothing.
            Assert.Null(libs.GetExplainSimplify(libs.GetDicIdx(1, 42)))
        End Using
    End Sub

    <Fact>
    Public Sub ChunksPlainOrGzippedAreJoinedAcrossTheirBoundaries()
        Dim entries As New Dictionary(Of String, String) From {{"a", "première entrée"}, {"b", "deuxième, plus longue entrée"}, {"c", "trois"}}
        ' Runs the same checks for gzipped (2) and plain (3) chunks. A chunk size of 8 bytes is
        ' shorter than every value but "trois", so those values are read back across chunk
        ' boundaries.
        For Each cara As Integer In {2, 3}
            Dim file As String = IO.Path.GetTempFileName
            DicWriter.Write(file, 7, entries, cara, 8)
            Using d As New DataOutput(file, Nothing)
                Assert.Equal(3, d.RecordCount)
                For i As Integer = 1 To 3
                    Dim idx As DBIndex = d.ReadIndex(i)
                    Assert.Equal(entries(idx.Word), d.ReadData(idx).Exp)
                Next
            End Using
        Next
        ' cara 0 is written as plain chunks by DicWriter, but DataOutput must refuse it with
        ' NotSupportedException while constructing.
        Dim encrypted As String = IO.Path.GetTempFileName
        DicWriter.Write(encrypted, 7, entries, 0)
        Assert.Throws(Of NotSupportedException)(Sub() Call New DataOutput(encrypted, Nothing).Dispose())
    End Sub

    <Fact>
    Public Sub DicDataTagsAndDicInfo()
        ' One explanation carrying every tag, so that each Exp property can be checked against its
        ' own part of the text.
        Dim d As New DicData With {.Word = "maison", .Exp = "<phon>mɛzɔ̃</phon><FC>n.f. <span class=cara>[建]</span>房子</FC><FF>demeure</FF><FE>house</FE><LJ>une maison@一座房子²la maison@家</LJ><SYN>logis</SYN><SPEC>spécial</SPEC>"}
        Assert.Equal("音标：mɛzɔ̃", d.ExpPhonitic)
        Assert.Equal({"demeure", "house", "logis", "spécial"}, {d.ExpFF, d.ExpFE, d.ExpSyn, d.ExpSpec})
        ' Only the FC part survives, with the bracketed span removed: "n.f. <span
        ' ...>[建]</span>房子" becomes "n.f. 房子".
        Assert.Equal("n.f. 房子", d.ExpSimplify(True))
        ' In LJ, "²" separates examples and "@" separates a sentence from its translation. The
        ' translation goes into an exp span below the sentence, and each example becomes its own
        ' li.
        Assert.Contains("une maison<br><span class=""exp"">一座房子</span></li><li>la maison", d.ExpLJ)
        Assert.Equal("a" & vbCrLf & "b", DicData.FilteHTML("a<br>b", True))
        Dim info As New DicInfo
        ' The first "@" field is the name; the remaining fields become the description, one line
        ' each, joined by CRLF.
        info.SetDetailInfo("Petit dico@ligne 1@ligne 2")
        Assert.Equal({"Petit dico", "ligne 1" & vbCrLf & "ligne 2"}, {info.DicName, info.DicDescription})
        Assert.Equal("法汉", DicInfo.getXMLCategory("<EuDic><DicCategory>法汉</DicCategory></EuDic>"))
        Assert.Null(DicInfo.getXMLCategory("<EuDic />"))
        Assert.Contains("Petit dico", info.GetInfoTxt)
        ' With capacity 2, adding a third pair evicts the oldest ("un"). Search looks up by value
        ' and returns the key, so value 1 is no longer found while value 3 gives "trois".
        Dim cache As New Cache(Of String, Integer)(2)
        cache.Add("un", 1) : cache.Add("deux", 2) : cache.Add("trois", 3)
        Dim found As String = Nothing
        Assert.False(cache.Search(1, found))
        Assert.True(cache.Search(3, found))
        Assert.Equal("trois", found)
    End Sub

    <Fact>
    Public Sub ConjugationFoundByAnyAccentFormAsTextHtmlAndSpeech()
        Dim cg As New ConjugaisonFetchPC(Dic & "cg.bin", Nothing)
        ' Case and accents are dropped when the form is looked up: "AIMÂMES" finds the stored form
        ' "aimames".
        Dim idx As DBIndex = cg.FindCG("AIMÂMES")
        Assert.Equal("aimames", idx.Word)
        ' GetCGDATA returns category indexes; here exactly one category matches, and its
        ' GetWhichCg minus 2 is 1. The call also leaves that tense in currentCGData, whose WhichCg
        ' is 3.
        Assert.Equal({1}, cg.GetCGDATA(0, idx, True).ToArray.Select(Function(c) cg.CGCategoryList(c).GetWhichCg - 2).ToArray)
        Assert.Equal(3, cg.currentCGData.WhichCg)
        Dim text As String = cg.CG_Generate(True, cg.currentCGData)
        Assert.StartsWith("Indicatif Passé Simple 直陈式 简单过去时" & vbCrLf & "j'aimai" & vbCrLf & " Tu aimas", text)
        ' False selects HTML: the page embeds the default style, heads it with the infinitive,
        ' highlights the looked-up form and adds tense tip 5.
        Dim html As String = cg.CG_Generate(False, cg.currentCGData)
        Assert.Contains("/*quavefen_style_Default*/", html)
        Assert.Contains("<h2>aimer</h2>", html)
        Assert.Contains("Nous <span class=""HighLightCG"">aimâmes</span>", html)
        Assert.Contains("时态提示 5", html)
        ' The full table as text must keep every tense, including the subjunctive and imperative,
        ' and strip the HTML tags.
        Dim all As String = cg.CG_GenerateAll(True, cg.currentCGData)
        Assert.Contains("Que j'aie aimé", all)
        Assert.Contains("(Vous) ayez aimé", all)
        Assert.DoesNotContain("<i>", all)
        Assert.DoesNotContain("<br />", all)
        ' Switching to tense 4 changes what the speech text reads out.
        cg.currentCGData.WhichCg = 4
        Assert.Contains("AIMER ?.", cg.CG_GenerateSpeak(cg.currentCGData))
        ' "parler" is not a stored form, so FindCG gives Nothing, yet the default indexer still
        ' returns text that contains the word.
        Assert.Null(cg.FindCG("parler"))
        Assert.Equal("fini", cg.FindCG("finies").Word)
        Assert.Contains("parler", cg("parler"))
    End Sub

    <Fact>
    Public Sub AlternativesOfAnEntryAreOfferedInTheDialog()
        Dim file As String = IO.Path.GetTempFileName
        Dim amer As String = SampleData.Verbs(0).Replace("aimer@0@", "amer@0@")
        ' Two verbs with identical forms, so that a form such as "aimons" belongs to both.
        DicWriter.Write(file, 100, SampleData.CgEntries({SampleData.Verbs(0), amer}))
        Dim cg As New ConjugaisonFetchPC(file, Nothing)
        Using ui As New UiDriver
            ' The dialog listing both infinitives with their tense is answered by choosing the
            ' second entry, as a double click on it would.
            ui.OnDialog = Sub(d)
                              Dim choice As frmMutiCG = CType(d, frmMutiCG)
                              Assert.Equal({"aimer （Indicatif Présent）", "amer （Indicatif Présent）"}, choice.lbChoices.Items.Cast(Of String).ToArray)
                              choice.lbChoices.SelectedIndex = 1
                              UiDriver.Invoke(choice, "lbChoices_DoubleClick", choice, EventArgs.Empty)
                          End Sub
            ' A choice of -1 asks the user, which must open exactly one frmMutiCG dialog.
            cg.GetCGDATA(-1, cg.FindCG("aimons"), False)
            Assert.Equal({"frmMutiCG"}, ui.Dialogs.ToArray)
        End Using
        Assert.Equal("amer", cg.currentCGData.CurrentCGOriginalForm)
        ' Choices 0 and 1 pick the first or second verb directly, with no dialog.
        cg.GetCGDATA(0, cg.FindCG("aimons"), False)
        Assert.Equal("aimer", cg.currentCGData.CurrentCGOriginalForm)
        ' A stored choice is taken as asked, whatever the lookup before it chose.
        cg.GetCGDATA(1, cg.FindCG("aimons"), False)
        Assert.Equal("amer", cg.currentCGData.CurrentCGOriginalForm)
    End Sub

    <Fact>
    Public Sub EachVerbOfASharedFormHasItsOwnTenseAndInfinitive()
        ' A second verb whose present is the first one's passé simple, and the other way round.
        Dim lines() As String = SampleData.Verbs(0).Split("#"c)
        ' Swapping the "#"-separated fields 1 and 3 moves the passé simple into the present of the
        ' copy, and the present into its passé simple.
        Dim swapped As String = lines(1)
        lines(1) = lines(3) : lines(3) = swapped
        lines(0) = lines(0).Replace("aimer@", "aimerbis@")
        Dim file As String = IO.Path.GetTempFileName
        DicWriter.Write(file, 100, SampleData.CgEntries({SampleData.Verbs(0), String.Join("#", lines)}))
        Dim cg As New ConjugaisonFetchPC(file, Nothing)
        Dim categories As List(Of String) = Nothing
        ' "aimas" is the passé simple of aimer and the present of aimerbis. The categories list
        ' comes back in the same order as the verbs.
        Assert.Equal({"aimer", "aimerbis"}, cg.GetCGOrgVerb(cg.FindCG("aimas"), categories).ToArray)
        Assert.Equal({"Indicatif Passé Simple", "Indicatif Présent"}, categories.ToArray)
    End Sub

    <Fact>
    Public Sub TenseNumbersMapToListPositions()
        Dim cg As New ConjugaisonFetchPC(Dic & "cg.bin", Nothing)
        ' Traced pairs: 0→0, 1→0, 3→4, 10→17, 13→5, 18→15, 99→18 and 50→0.
        Assert.Equal({0, 0, 4, 17, 5, 15, 18, 0}, {0, 1, 3, 10, 13, 18, 99, 50}.Select(Function(n) cg.GetCgListIdx(n)).ToArray)
        ' Position 19 is past the list, so it gives an empty tooltip and a Nothing category.
        Assert.Equal("", cg.CgToolTip(19))
        Assert.Null(cg.CGCategoryList(19))
    End Sub
End Class

''' <summary>
''' The word list of the intelligent input, read from dic\IntelliInput.bin.
''' </summary>
Public Class IntelliInputTests
    Private Shared ReadOnly File As String = FrDBConstants.ApplicationPath & "/dic/IntelliInput.bin"

    ''' <summary>Writes the list: header, index records (start, length, rate), words, one data chunk.</summary>
    Private Shared Sub WriteList(ByVal cara As Integer, ByVal words() As String, ByVal chunk As String)
        ' Header fields are written first into ms, because headerLen is written twice ahead of
        ' them in the file.
        Dim ms As New IO.MemoryStream, h As New IO.BinaryWriter(ms)
        Dim wordBuf() As Byte = Text.Encoding.UTF8.GetBytes(String.Concat(words))
        ' The sum matches the header writes below. For example, 5 is the bytes of "liste", the
        ' Longs count 8, and the total is 69.
        Dim headerLen As Integer = 4 + 4 + 5 + 4 + 4 + 4 + 4 + 8 + 8 + 4 + 4 + 4 + 8 + 4
        ' Fixed part: magic (2), headerLen twice (4+4), cara (4), second magic (2), version (4),
        ' 1018 zero bytes and the header. With headerLen 69 this comes to 1107.
        Dim fixedLen As Integer = 2 + 4 + 4 + 4 + 2 + 4 + 1018 + headerLen
        ' After the fixed part come the chunk count (4), two Int64 chunk bounds (16) and a Boolean
        ' (1), so the index starts at 1128.
        Dim indexStart As Long = fixedLen + 4 + 8 * 2 + 1
        h.Write(3) : h.Write(5) : h.Write(Text.Encoding.UTF8.GetBytes("liste")) : h.Write(1UI) : h.Write(4) : h.Write(31)
        h.Write(chunk.Length) : h.Write(indexStart) : h.Write(indexStart + 10 * words.Length) : h.Write(wordBuf.Length)
        h.Write(words.Length) : h.Write(10) : h.Write(0L) : h.Write(1024)
        Using bw As New IO.BinaryWriter(IO.File.Create(File))
            bw.Write(CUShort(&H1156)) : bw.Write(headerLen) : bw.Write(headerLen) : bw.Write(cara) : bw.Write(CUShort(&HC34)) : bw.Write(3UI)
            bw.Write(New Byte(1017) {}) : bw.Write(ms.ToArray)
            ' With {"aimer","été"}, both words are 5 UTF-8 bytes, so the two 10-byte index records
            ' end at 1148 and the words end at 1158, where the data chunk begins.
            Dim dataStart As Long = indexStart + 10 * words.Length + wordBuf.Length
            bw.Write(2) : bw.Write(dataStart) : bw.Write(dataStart + Text.Encoding.UTF8.GetByteCount(chunk)) : bw.Write(True)
            Dim pos As Integer = 0
            For i As Integer = 0 To words.Length - 1
                ' Each index record is start (Int32), byte length (Int16) and rate (Int32). The
                ' rate is the position plus 1, which is why the second word reads back with rate
                ' 2.
                bw.Write(pos) : bw.Write(CShort(Text.Encoding.UTF8.GetByteCount(words(i)))) : bw.Write(i + 1)
                pos += Text.Encoding.UTF8.GetByteCount(words(i))
            Next
            bw.Write(wordBuf) : bw.Write(Text.Encoding.UTF8.GetBytes(chunk))
        End Using
    End Sub

    <Fact>
    Public Sub ReadsAnUnencryptedListAndRefusesAnEncryptedOne()
        FrResource.Initialize()
        Try
            WriteList(2, {"aimer", "été"}, "aimer être")
            Dim list As New IntellisenseDataOutput
            Assert.Equal(2, list.RecordCount)
            Dim second As IntellisenseDicIndex = list.ReadIndex(2)
            Assert.Equal({"été", "2"}, {second.Word, CStr(second.Rate)})
            Assert.Equal("aimer être", list.ReadData(0))
            IO.File.Delete(File)
            ' A list with cara 0 must load with no records and show the Lib.LoadErr message,
            ' captured here by UiDriver.
            WriteList(0, {"aimer"}, "x")
            Using ui As New UiDriver
                Assert.Equal(0, New IntellisenseDataOutput().RecordCount)
                Assert.Equal({FrResource.GetText("Lib.LoadErr")}, ui.Messages.ToArray)
            End Using
        Finally
            IO.File.Delete(File)
        End Try
    End Sub
End Class

''' <summary>
''' Online dictionary pages turned into explanations, per kind of dictionary.
''' </summary>
Public Class OnlineDictionaryTests
    ''' <summary>
    ''' The template's @ placeholders are filled per dictionary kind. Placeholders a kind does not
    ''' fill stay in the explanation, as the expected strings below show.
    ''' </summary>
    Private Shared ReadOnly Meta As String = "<EuDic><OnlineDic Encoding=""utf-8""><URL_GetExp>http://example.org/?q=@word</URL_GetExp><base_html>&lt;h1&gt;@word&lt;/h1&gt;@exp@phon@def@sent&lt;!--img--&gt;</base_html></OnlineDic></EuDic>"

    ''' <summary>
    ''' Feeds a fetched page in as the explanation and returns the parsed result through explain.
    ''' </summary>
    Private Shared Function Parse(ByVal libId As Integer, ByVal page As String, ByRef explain As String) As Boolean
        Dim d As New OnlineDicData(libId, Nothing, "maison", False) With {.Explain = page}
        Dim ok As Boolean = New OnlineDataOutput(Meta).ParseExplain(d)
        explain = d.Explain
        Return ok
    End Function

    <Fact>
    Public Sub EachKindOfPageGivesItsExplanationOrNotFound()
        Dim exp As String = Nothing
        Assert.True(New OnlineDataOutput(Meta).Avaliable)
        Assert.False(New OnlineDataOutput("<x/>").Avaliable)
        ' Kind 20001 appends the contentbox text after the unchanged template; the "introuvable"
        ' page counts as not found.
        Assert.True(Parse(20001, "<html><div id='contentbox'>habitation</div></html>", exp))
        Assert.Equal("<h1>@word</h1>@exp@phon@def@sent<!--img-->habitation", exp)
        Assert.False(Parse(20001, "<div id='contentbox'>Cette forme est introuvable</div>", exp))
        Assert.True(Parse(20010, "<div id='content_wrapper'><a href=""/wiki/Toit"">toit</a></div>", exp))
        Assert.Equal("<a href=""oln://Toit"">toit</a>", exp)
        Assert.False(Parse(20014, "您可以新建这个页面", exp))
        ' Kind 20011 puts the doctitle in place of @word and the summary in place of @exp; a false
        ' flag means not found.
        Assert.True(Parse(20011, "<response><flag>true</flag><summary>住所</summary><doctitle>房子</doctitle><firstimg>null</firstimg></response>", exp))
        Assert.Equal("<h1>房子</h1>住所@phon@def@sent<!--img-->", Net.WebUtility.HtmlDecode(exp))
        Assert.False(Parse(20011, "<response><flag>false</flag></response>", exp))
        ' Kind 20012 joins the cn block, without its h2, with the en block.
        Assert.True(Parse(20012, "<div id='cn'><h2>x</h2>房子</div><div id='en'>house</div>", exp))
        Assert.Equal("房子house", exp)
        Assert.False(Parse(20012, "未找到和您的关键词", exp))
        ' Kind 20013 fills @word with the key and @phon and @def with the pronunciation and
        ' definition. Each sentence becomes an li with its translation; a "Not Found" definition
        ' fails.
        Assert.True(Parse(20013, "<dict><key>maison</key><pron>mɛzɔ̃</pron><def>房子</def><sent><orig>la maison</orig><trans>家</trans></sent></dict>", exp))
        Assert.Equal("<h1>maison</h1>@expmɛzɔ̃房子<li>la maison<br /><span class=""exp"">家</span></li><!--img-->", Net.WebUtility.HtmlDecode(exp))
        Assert.False(Parse(20013, "<dict><def>Not Found</def></dict>", exp))
    End Sub
End Class

''' <summary>
''' The text helpers of both libraries.
''' </summary>
Public Class TextHelperTests
    <Fact>
    Public Sub WordEndsAreRemovedIntoSuggestions()
        ' Each suggestion carries a label for the ending removed; "heureuses" yields the feminine
        ' form first, then the plural.
        Assert.Equal({"heureux|阴性变化", "heureuse|复数变化"}, NormalizeFr.RemoveWordEnd("heureuses").Select(Function(n) n.Word & "|" & n.Ifo).Take(2).ToArray)
        Assert.Equal("cheval|复数变化", NormalizeFr.RemoveWordEnd("chevaux").Select(Function(n) n.Word & "|" & n.Ifo).First)
        Assert.Equal({"émail", "mal"}, {"émaux", "maux"}.Select(Function(w) NormalizeFr.RemoveWordEnd(w).First.Word).ToArray)
        Assert.Contains("aime", NormalizeFr.RemoveWordEnd("aimées").Select(Function(n) n.Word))
    End Sub

    <Fact>
    Public Sub DistancePinyinAndCompression()
        ' One inserted letter gives distance 1; "chat" to "chien" needs two substitutions and one
        ' insertion, so 3.
        Assert.Equal(1, WordDistance.CalcDistance("maison".ToCharArray, "maisons".ToCharArray, 5))
        Assert.Equal(2, WordDistance.CalcDistance("chat".ToCharArray, "chien".ToCharArray, 5) - 1)
        FrResource.Initialize()
        ' Tone-marked syllables are separated by spaces and punctuation is kept; GetPy wraps each
        ' reading in a PY div after its character.
        Assert.Equal("zhōng wén!", PySupport.GetPlainPy("中文!"))
        Assert.Equal("zhongwen", PySupport.GetPyNoSpace("中文"))
        Assert.Equal("中<div class=""PY"">(zhōng)</div> x", PySupport.GetPy("中x"))
        Dim text As String = "Grüß Gott, 你好"
        Assert.Equal(text, SystemCtrl.deCompressData(SystemCtrl.compressData(text)))
        ' The gzip data ends with the length of the text, and nothing follows it.
        Dim gz() As Byte = Convert.FromBase64String(SystemCtrl.compressData(text))
        Assert.Equal(System.Text.Encoding.UTF8.GetByteCount(text), BitConverter.ToInt32(gz, gz.Length - 4))
        ' Input that is not Base64 gives an empty string rather than an exception.
        Assert.Equal("", SystemCtrl.deCompressData("not base64!"))
    End Sub

    <Fact>
    Public Sub CharacterTypesSentencesAndLines()
        Assert.Equal({DBEnums.CHAR_TYPE.WESTEN_CHAR, DBEnums.CHAR_TYPE.GUILLEMET, DBEnums.CHAR_TYPE.SPACE, DBEnums.CHAR_TYPE.OTHER},
                     {"é"c, "'"c, " "c, "5"c}.Select(Function(c) SystemCtrl.CheckCharType(c)).ToArray)
        Assert.True(SystemCtrl.IsSentence("Il fait beau, non."))
        Assert.False(SystemCtrl.IsSentence("maison"))
        Assert.False(SystemCtrl.isChineseLine("Bonjour le monde"))
        Assert.True(SystemCtrl.IsValueLine("Ça va très bien"))
        ' Fields are separated by apostrophes; the word is the first, the explanation the second
        ' and the id the sixth.
        Dim line As String = "ClsRevData'解释'2024-01-02'1'phon'7"
        Dim rev As ClsRevData.RevStructure = New ClsRevData().AssignRevStructure(line)
        Assert.Equal({"ClsRevData", "解释", "7"}, {rev.Word, rev.Exp, CStr(rev.ID)})
        ' A line with too few fields gives id 0, as does reading from an empty file.
        Assert.Equal(0, New ClsRevData().AssignRevStructure("a'b").ID)
        Dim revFile As New ClsRevData
        revFile.Initialize(IO.Path.GetTempFileName)
        Assert.Equal(0, revFile.GetNextRevStructure().ID)
        revFile.DisposeRevFile()
        Dim chinese As String = "学习汉语"
        ' Both conversions change the string passed by reference and round-trip these characters.
        SystemCtrl.GetBig5(chinese)
        Assert.Equal("學習漢語", chinese)
        SystemCtrl.GetGB(chinese)
        Assert.Equal("学习汉语", chinese)
    End Sub

    <Fact>
    Public Sub LicenceCodesAreRefusedUnlessValid()
        Assert.False(SystemCtrl.ValidLicenseCode(Nothing))
        Assert.False(SystemCtrl.ValidLicenseCode("XABCDE-FGHIJ-KLMNO-PQR"))
        Assert.False(SystemCtrl.ValidLicenseCode("short"))
        Assert.False(SystemCtrl.CheckREGKey(SystemCtrl.getMachineCode, "ANY-SERIAL"))
        Assert.Null(SystemCtrl.GetREGKeyOnline(Nothing, True))
        ' Activation of a code in valid format returns an empty string, while Nothing gives
        ' Nothing.
        Assert.Equal("", SystemCtrl.GetREGKeyOnline("XABCDE-FGHIJ-KLMNO-PQR", True))
        Assert.Matches("^H\d{7}$", SystemCtrl.getMachineCode)
    End Sub

    <Fact>
    Public Sub ResourcesTipsAndProverbs()
        FrResource.Initialize()
        Assert.Equal("朗读与翻译", FrResource.GetText("Parler.Title"))
        Assert.Equal({"zh-CHS"}, FrResource.GetInstalledLocales.Select(Function(c) c.Name).ToArray)
        Assert.EndsWith("style.css", FrResource.GetMainStyleFile)
        FrResource.SetLocalRes("fr-FR")
        Assert.Equal("朗读与翻译", FrResource.GetText("Parler.Title"))
        ' Tips are turned into traditional characters only while that language is chosen.
        Dim res As String = FrDBConstants.ApplicationPath & "/dat/res/Strings."
        ' A copy of the simplified resources makes zh-CHT an installed language for the duration
        ' of the check.
        IO.File.Copy(res & "zh-CHS.resources", res & "zh-CHT.resources", True)
        Try
            FrResource.SetLocalRes("zh-CHT")
            Assert.True(FrResource.EnableBig5)
            FrResource.SetLocalRes("zh-CHS")
            Assert.False(FrResource.EnableBig5)
        Finally
            IO.File.Delete(res & "zh-CHT.resources")
        End Try
        ' Index 4 is past the available tips and proverbs: each call returns the first one and
        ' resets its index to 0.
        Dim config As New Configuration With {.system_Main_TipsIdx = 4, .System_ProverbIdx = 4,
            .System_ProverbPos = FrDBConstants.ApplicationPath & "\frqod\proverb_fc.frqod"}
        Dim tip As String = Nothing
        FrResource.GetTip(config, tip)
        Assert.Equal("小提示：把鼠标停在背单词工具条上可以暂停滚动。", tip)
        Assert.Equal(0, config.system_Main_TipsIdx)
        FrResource.GetLocalProverb(config, tip)
        Assert.StartsWith("Vouloir, c'est pouvoir.", tip)
        Assert.Equal(0, config.System_ProverbIdx)
        Dim file As String = IO.Path.GetTempFileName
        ' Index 5 on a two-line file wraps to the first line, turns "@" into "<BR>" and leaves the
        ' index at 1.
        IO.File.WriteAllLines(file, {"un@deux", "trois"})
        config.System_ProverbPos = file
        config.System_ProverbIdx = 5
        FrResource.GetLocalProverb(config, tip)
        Assert.Equal("un<BR>deux", tip)
        Assert.Equal(1, config.System_ProverbIdx)
        ' Opening with FileShare.None fails if GetLocalProverb left the file open.
        IO.File.Open(file, IO.FileMode.Open, IO.FileAccess.ReadWrite, IO.FileShare.None).Dispose()
    End Sub
End Class
