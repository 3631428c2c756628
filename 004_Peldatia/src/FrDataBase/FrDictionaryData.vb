' Looks up German verb conjugation records in a dictionary database and renders one tense of a
' verb as an HTML page or as plain text. FindCG normalises a word and binary-searches the sorted
' index for it. GetCGDATA loads the matching record, picks one alternative when the record holds
' several, and parses it into the shared currentCGData. CG_Generate then fills the template
' placeholders from that data. Database must be assigned before any lookup; the derived class does
' this in its constructor, and Dispose releases and clears it.
Imports System.Text.RegularExpressions

Namespace FrDataBase

Public MustInherit Class DeConjugaisonFetchBase
    Implements IDisposable

#Region "Private fields "

    ''' <summary>
    ''' Cached page template; the derived CgHTMLTemple getter fills it on first use while it is
    ''' still Nothing.
    ''' </summary>
    Protected m_CgHTMLTemple As String
    ''' <summary>
    ''' Built on the first access of CGCategoryList; positions 0 to 16 hold tense numbers 1 to 17,
    ''' and position 17 holds the "all" entry.
    ''' </summary>
    Private m_CGCategoryList As ArrayList
    ''' <summary>
    ''' Chinese tense labels; position i describes the category with number i + 1 in CGCategoryList.
    ''' </summary>
    Public mCgToolTip() As String = {"直陈式 现在时", "直陈式 过去时", "直陈式  现在完成时", "直陈式 过去完成时", _
            "直陈式 第一将来时", "直陈式 第二将来时", "条件式 现在时", "条件式 现在完成时", _
            "虚拟式 现在时", "虚拟式 过去时", "虚拟式 现在完成时", "虚拟式 过去完成时", _
            "虚拟式 第一将来时", "虚拟式 第二将来时", "命令式 现在时", "现在分词", _
            "过去分词"}

    ''' <summary>
    ''' This must equal the number of entries in mCgToolTip and in CGCategoryList, which are
    ''' parallel by position; CGCategoryList holds one more after them, the "all" entry (99).
    ''' </summary>
    Public Const CATEGORY_LEN As Integer = 17
    ''' <summary>
    ''' An index outside 0 to 16 returns an empty string instead of throwing, so CgToolTip(98),
    ''' reached for category number 99, gives "".
    ''' </summary>
    Default Public ReadOnly Property CgToolTip(ByVal i As Integer) As String
        Get
            If (i >= 0 AndAlso i < CATEGORY_LEN) Then

                Return mCgToolTip(i)
            Else
                Return ""
            End If
        End Get
    End Property

    ''' <summary>
    ''' Turns a 1-based category number, as stored in WhichCg, into a list position; for example, 5
    ''' (Futur I) becomes 4.
    ''' </summary>
    Public Function GetCgListIdx(ByVal CategoryIdx As Integer) As Integer
        Return CategoryIdx - 1
    End Function

    ''' <summary>
    ''' Maps a position to a category entry. 99 selects the "all" entry at position 17, 0 to 16
    ''' select that position, and any other value falls back to position 0. For example, idx 3 gives
    ''' "Indikativ Plusquamperfekt", whose number is 4.
    ''' </summary>
    Public ReadOnly Property CGCategoryList(ByVal idx As Integer) As GListCG
        Get
            If (m_CGCategoryList Is Nothing) Then
                m_CGCategoryList = New ArrayList(CATEGORY_LEN)
                m_CGCategoryList.Add(New GListCG("Indikativ Präsens", 1))
                m_CGCategoryList.Add(New GListCG("Indikativ Präteritum", 2))
                m_CGCategoryList.Add(New GListCG("Indikativ Perfekt", 3))
                m_CGCategoryList.Add(New GListCG("Indikativ Plusquamperfekt", 4))
                m_CGCategoryList.Add(New GListCG("Indikativ Futur I", 5))
                m_CGCategoryList.Add(New GListCG("Indikativ Futur II", 6))
                m_CGCategoryList.Add(New GListCG("Konditional Präsens", 7))
                m_CGCategoryList.Add(New GListCG("Konditional Perfekt", 8))
                m_CGCategoryList.Add(New GListCG("Konjunktiv Präsens", 9))
                m_CGCategoryList.Add(New GListCG("Konjunktiv Präteritum", 10))
                m_CGCategoryList.Add(New GListCG("Konjunktiv Perfekt", 11))
                m_CGCategoryList.Add(New GListCG("Konjunktiv Plusquamperfekt", 12))
                m_CGCategoryList.Add(New GListCG("Konjunktiv Futur I", 13))
                m_CGCategoryList.Add(New GListCG("Konjunktiv Futur II", 14))
                m_CGCategoryList.Add(New GListCG("Imperativ Präsens", 15))
                m_CGCategoryList.Add(New GListCG("Partizip Präsens", 16))
                ' Uses the constant so the last tense number stays equal to CATEGORY_LEN, which is
                ' 17.
                m_CGCategoryList.Add(New GListCG("Partizip Perfekt", CATEGORY_LEN))
                m_CGCategoryList.Add(New GListCG("Alle Konjugationen", 99))
            End If
            Dim tmp As Integer = idx
            If (tmp = 99) Then '所有
                Return CType(m_CGCategoryList(CATEGORY_LEN), GListCG)
            ElseIf (tmp >= 0 AndAlso tmp <= CATEGORY_LEN - 1) Then
                Return CType(m_CGCategoryList(idx), GListCG)
            End If
            Return CType(m_CGCategoryList(0), GListCG)
        End Get
    End Property

    ''' <summary>
    ''' Derived classes build the page shown when the given word has no conjugation record.
    ''' </summary>
    Public MustOverride ReadOnly Property CgNoFoundTemple(ByVal NoFoundWord As String) As String

#End Region

#Region "Private cgmethods"
    Private Sub CGWriteCaraTxt(ByRef cgMainTmp As String, ByRef currentCGData As DeConjugaison)
        Dim groupstr As String
        If currentCGData.IS_Sich Then
            groupstr = "反身动词<br />"
        End If
        If (currentCGData.Prefix_Verb <> "") Then
            cgMainTmp = cgMainTmp.Replace("@GROUP", groupstr & "可分动词，前缀：<b>" & currentCGData.Prefix_Verb & "</b>")
        Else
            cgMainTmp = cgMainTmp.Replace("@GROUP", groupstr & "不可分动词")
        End If

        cgMainTmp = cgMainTmp.Replace("@UTILISATION", "一般以" & currentCGData.Auxiliary_Verb & "作助动词")

    End Sub

#End Region

    ''' <summary>
    ''' Must be set before GetCGIdx, FindCG or any read; the derived constructor assigns it.
    ''' </summary>
    Friend Database As DataOutput

    ''' <summary>
    ''' Reads the index entry at a 1-based record position and tags it as a conjugation item.
    ''' </summary>
    Public Function GetCGIdx(ByVal RecordId As Integer) As DBIndex
        Dim idx As DBIndex = Me.Database.ReadIndex(RecordId)
        idx.RecordType = DBEnums.RecordItem_TYPE.CONJUGAISON_Item
        Return idx
    End Function

    ''' <summary>
    ''' Nothing and "" both compare equal to Nothing in VB, so both return Nothing.
    ''' </summary>
    Public Function FindCG(ByVal Verb As String) As DBIndex
        If (Verb = Nothing) Then
            Return Nothing
        End If
        ' Strips accents and trims so the key has the same form as the stored index keys.
        Verb = IndexOprt.RemoveAccentForIdx(Verb).Trim
        Dim fetchList As DBIndex = FindCGByIdx(Verb)
        ' FindCGByIdx returns its last probe even on a miss, so only an exact key match is
        ' accepted.
        If (fetchList.Idx = Verb) Then
            Return fetchList
        End If
        Return Nothing

    End Function

    Protected Sub New()
    End Sub

    Public MustOverride ReadOnly Property CgHTMLTemple() As String

    ''' <summary>
    ''' Binary search over records 1 to RecordCount, which must be sorted in MyCompare order. With
    ''' 100 records it probes 50; if that key sorts below the target, it next probes 75. On a miss
    ''' it returns the last entry probed, and with no records it returns Nothing.
    ''' </summary>
    Private Function FindCGByIdx(ByVal CGToFind As String) As DBIndex
        Dim currentIdx As DBIndex = Nothing
        Dim i, comparedId, lowId, highId As Integer
        lowId = 1
        highId = Me.Database.RecordCount
        While (lowId <= highId)
            ' Shifting right by one halves the sum, giving the midpoint.
            i = (lowId + highId) >> 1
            currentIdx = GetCGIdx(i)
            comparedId = IndexOprt.MyCompare(currentIdx.Idx, CGToFind)
            If (comparedId = 0) Then
                Exit While
            ElseIf (comparedId < 0) Then
                lowId = i + 1
            Else
                highId = i - 1
            End If
        End While
        Return currentIdx
    End Function

    ''' <summary>
    ''' Finds which tense holds the looked-up form and appends that category's name to VerbCategory.
    ''' It returns a one-element list with the record text before the first "#". The record must
    ''' have at least eleven "#"-separated fields and must contain a "#".
    ''' </summary>
    Public Function GetCGOrgVerb(ByVal cgidx As DBIndex, ByRef VerbCategory As List(Of String)) As List(Of String)
        Dim cgContent As String = Database.ReadData(cgidx).Exp
        Dim ay() As String
        Dim toCompare As String = IndexOprt.RemoveAccentForIdx("@" & cgidx.Word & "@")
        ' Turning "#" into "@#@" before splitting wraps every inner field in "@". For example,
        ' "a#b#c" splits into "a@", "@b@" and "@c", so "@word@" matches only a form delimited by
        ' "@" on both sides.
        ay = IndexOprt.RemoveAccentForIdx(cgContent.Replace("#", "@#@")).Split(CChar("#"))
        If VerbCategory Is Nothing Then
            VerbCategory = New List(Of String)
        End If

        ' The first matching field wins. Fields 4 to 10 map to category positions 0, 1, 8, 9, 14,
        ' 15 and 16; if nothing matches, nothing is added.
        If (InStr(ay(4), toCompare) > 0) Then
            VerbCategory.Add(CGCategoryList(0).ToString)
        ElseIf (InStr(ay(5), toCompare) > 0) Then
            VerbCategory.Add(CGCategoryList(1).ToString)
        ElseIf (InStr(ay(6), toCompare) > 0) Then
            VerbCategory.Add(CGCategoryList(8).ToString)
        ElseIf (InStr(ay(7), toCompare) > 0) Then
            VerbCategory.Add(CGCategoryList(9).ToString)
        ElseIf (InStr(ay(8), toCompare) > 0) Then
            VerbCategory.Add(CGCategoryList(14).ToString)
        ElseIf (InStr(ay(9), toCompare) > 0) Then
            VerbCategory.Add(CGCategoryList(15).ToString)
        ElseIf (InStr(ay(10), toCompare) > 0) Then
            VerbCategory.Add(CGCategoryList(16).ToString)
        End If

        Dim fetchList As List(Of String) = New List(Of String)
        fetchList.Add(cgContent.Substring(0, InStr(cgContent, "#") - 1))
        Return fetchList
    End Function
    ''' <summary>
    ''' Optional per-word replacement records, checked before the database.
    ''' </summary>
    Protected UpdateTable As Generic.Dictionary(Of String, String)

    ''' <summary>
    ''' A word missing from UpdateTable, or one mapped to Nothing or "", falls through to the
    ''' database record.
    ''' </summary>
    Public Function GetCGOrgLine(ByVal cgIdx As DBIndex) As String
        Dim CgDat As String
        If (Not (UpdateTable Is Nothing)) Then
            UpdateTable.TryGetValue(cgIdx.Word, CgDat) '查找更新的词库
        End If
        If (CgDat = Nothing) Then '没找到
            CgDat = Database.ReadData(cgIdx).Exp
        End If
        Return CgDat
    End Function
    ''' <summary>
    ''' Parses cgExp into a new DeConjugaison and hands it back through ByRef. The returned list
    ''' always starts with 0, so GetCGDATA's DeconjMode(0) is always 0. Structure fields 5 to 10 add
    ''' positions 1, 8, 9, 14, 15 and 16 when the word appears in them as a substring.
    ''' </summary>
    Protected Function FormatCGDATA(ByVal cgExp As String, ByVal cgIdx As DBIndex, ByVal NeedHighLight As Boolean, _
                                    ByRef currentCGData As DeConjugaison) As List(Of Integer)

        currentCGData = New DeConjugaison(cgExp)
        Dim DeconjMode As List(Of Integer) = New List(Of Integer)
        DeconjMode.Add(0)
        If (InStr(currentCGData.CgStructData(5), cgIdx.Word) > 0) Then
            DeconjMode.Add(1)
        End If
        If (InStr(currentCGData.CgStructData(6), cgIdx.Word) > 0) Then
            DeconjMode.Add(8)
        End If
        If (InStr(currentCGData.CgStructData(7), cgIdx.Word) > 0) Then
            DeconjMode.Add(9)
        End If
        If (InStr(currentCGData.CgStructData(8), cgIdx.Word) > 0) Then
            DeconjMode.Add(14)
        End If
        If (InStr(currentCGData.CgStructData(9), cgIdx.Word) > 0) Then
            DeconjMode.Add(15)
        End If
        If (InStr(currentCGData.CgStructData(10), cgIdx.Word) > 0) Then
            DeconjMode.Add(16)
        End If
        Return DeconjMode
    End Function

    ''' <summary>
    ''' Wraps every occurrence of mode in a span with class HighLightCG.
    ''' </summary>
    Friend Overridable Function GetHighLightLine(ByVal s As String, ByVal mode As String) As String

        Return s.Replace(mode, "<span class=""HighLightCG"">" & mode & "</span>")

    End Function

#Region "Public Cg Fetch methods"

#Region "cg display methods"

    Public Function CG_Generate(ByVal plainTxt As Boolean, ByRef currentCGData As DeConjugaison) As String

        Dim MainCGTxt As String
        Dim cgListTxt As String
        Dim cgCara As String
        Dim mainTxt As String
        ' A zero WhichCg is written back as 1 on the caller's object, so Indikativ Präsens becomes
        ' the default.
        If (currentCGData.WhichCg = 0) Then
            currentCGData.WhichCg = 1
        End If
        If plainTxt Then
            mainTxt = "<BR>@GROUP<BR>@UTILISATION<BR>@MAINCG<BR>@CGTIPS"
        Else
            mainTxt = Me.CgHTMLTemple.Replace("@HEADTEXT", currentCGData.Word)
        End If

        CGWriteCaraTxt(mainTxt, currentCGData)
        MainCGTxt = ""
        ' A number not listed leaves MainCGTxt empty; 99 hands the whole job to CG_GenerateAll.
        Select Case currentCGData.WhichCg
            Case 1
                MainCGTxt = MainCGTxt & currentCGData.Indikativ_Präsens
            Case 2
                MainCGTxt = MainCGTxt & currentCGData.Indikativ_Präteritum
            Case 3
                MainCGTxt = MainCGTxt & currentCGData.Indikativ_Perfekt
            Case 4
                MainCGTxt = MainCGTxt & currentCGData.Indikativ_Plusquamperfekt
            Case 5
                MainCGTxt = MainCGTxt & currentCGData.Indikativ_Futur_I
            Case 6
                MainCGTxt = MainCGTxt & currentCGData.Indikativ_Futur_II
            Case 7
                MainCGTxt = MainCGTxt & currentCGData.Konditional_Präsens
            Case 8
                MainCGTxt = MainCGTxt & currentCGData.Konditional_Perfekt
            Case 9
                MainCGTxt = MainCGTxt & currentCGData.Konjunktiv_Präsens
            Case 10
                MainCGTxt = MainCGTxt & currentCGData.Konjunktiv_Präteritum
            Case 11
                MainCGTxt = MainCGTxt & currentCGData.Konjunktiv_Perfekt
            Case 12
                MainCGTxt = MainCGTxt & currentCGData.Konjunktiv_Plusquamperfekt
            Case 13
                MainCGTxt = MainCGTxt & currentCGData.Konjunktiv_Futur_I
            Case 14
                MainCGTxt = MainCGTxt & currentCGData.Konjunktiv_Futur_II
            Case 15
                MainCGTxt = MainCGTxt & currentCGData.Imperativ_Präsens
            Case 16
                MainCGTxt = MainCGTxt & currentCGData.Partizip_Präsens
            Case 17
                MainCGTxt = MainCGTxt & currentCGData.Partizip_Perfekt
            Case 99
                Return CG_GenerateAll(plainTxt, currentCGData)
        End Select

        ' For example, WhichCg 7 gives position 6, so the text is "Konditional Präsens" followed
        ' by its tooltip.
        cgListTxt = CGCategoryList(GetCgListIdx(currentCGData.WhichCg)).ToString & "<BR>" &
                    Me.CgToolTip(GetCgListIdx(currentCGData.WhichCg))

        mainTxt = mainTxt.Replace("@MAINCG", MainCGTxt).Replace("@CGTYPE", cgListTxt)

        ' The plain layout has no @CGTYPE, so only HTML output shows the category text. Plain
        ' output also never loads cgCaraArray.
        If (plainTxt) Then
            Return mainTxt.Replace("<BR>", vbCrLf).Replace(vbTab, " ").Replace("@CGTIPS", "")
        End If
        cgCara = Me.cgCaraArray(currentCGData.WhichCg)
        Return mainTxt.Replace("@CGTIPS", cgCara)

    End Function
    ''' <summary>
    ''' Tip lines loaded once from the database.
    ''' </summary>
    Private _cgCara As List(Of String)

    Public ReadOnly Property cgCaraArray(ByVal whichcg As Integer) As String

        Get
            If (_cgCara Is Nothing) Then
                Dim cgLine As DBIndex = Database.ReadIndex(1)
                Debug.Assert(cgLine.Word = "=cgcara=")
                Dim data As DicData = Database.ReadData(cgLine)
                _cgCara = New List(Of String)(data.Exp.Split(CChar(vbCr)))

            End If
            Return _cgCara(whichcg - 1)
        End Get
    End Property

    Public Function CG_GenerateAll(ByVal plainTxt As Boolean, ByRef currentCGData As DeConjugaison) As String
        Return ""
    End Function

    ''' <summary>
    ''' Returns the current data's original-form text.
    ''' </summary>
    Public Function CG_GenerateSpeak(ByVal currentCGData As DeConjugaison) As String
        Return currentCGData.CurrentCGOriginalForm
    End Function
#End Region

#End Region

#Region "IDisposable Members"

    ''' <summary>
    ''' release memory
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Releases the database first, then clears the reference.
        Me.Database.Dispose()
        Me.Database = Nothing
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class
Partial Public Class ConjugaisonFetchPC
    Inherits DeConjugaisonFetchBase
    ''' <summary>
    ''' Opens the conjugation database from the dictionary name and base path, and starts with an
    ''' empty DeConjugaison.
    ''' </summary>
    Public Sub New(ByVal DictionaryName As String, ByVal motherPath As String)
        currentCGData = New DeConjugaison
        Me.Database = New DataOutput(DictionaryName, motherPath)
    End Sub
    Public Overrides ReadOnly Property CgHTMLTemple() As String
        Get
            ' Also true for "", which triggers a rebuild. The build inlines the style file at
            ' <!--cssstyle--> and main.js at //_extra_javascript; both files are read only when
            ' the cache is rebuilt.
            If (m_CgHTMLTemple = Nothing) Then
                m_CgHTMLTemple = FrResource.GetText("HtmlTemple.CG")
                Dim strStyle As String = System.IO.File.ReadAllText(FrResource.GetMainStyleFile())
                Dim ScriptJS As String = System.IO.File.ReadAllText(FrDBConstants.ApplicationPath & "\dat\res\main.js")
                m_CgHTMLTemple = m_CgHTMLTemple.Replace("<!--cssstyle-->", strStyle).Replace("//_extra_javascript", ScriptJS)
            End If
            Return Me.m_CgHTMLTemple
        End Get
    End Property
    ''' <summary>
    ''' Re-reads the style file on every access; nothing here is cached.
    ''' </summary>
    ReadOnly Property CgStartTemple() As String
        Get
            Dim strStyle As String = System.IO.File.ReadAllText(FrResource.GetMainStyleFile())
            Return FrResource.GetText("HtmlTemple.CGStart").Replace("<!--cssstyle-->", strStyle)
        End Get
    End Property

    ''' <summary>
    ''' Puts the word into the not-found snippet and inserts that snippet into the start page at
    ''' &lt;!--nofound--&gt;.
    ''' </summary>
    Overloads Default Public Overrides ReadOnly Property CgNoFoundTemple(ByVal NoFoundWord As String) As String
        Get
            Dim CGNoFound As String
            CGNoFound = FrResource.GetText("HtmlTemple.CGNoFound").Replace("@NoFoundWord", NoFoundWord)
            Return Me.CgStartTemple.Replace("<!--nofound-->", CGNoFound)
        End Get
    End Property

    ''' <summary>
    ''' A record may hold several alternatives separated by "!". Each parsable alternative adds a
    ''' label and an original-form pair to ChoiceList. A MultiCGIdx of -1 lets the user choose in a
    ''' dialog; any other value is clamped. The chosen alternative is parsed into the shared
    ''' currentCGData.
    ''' </summary>
    Public Function GetCGDATA(ByVal MultiCGIdx As Integer, ByVal cgIdx As DBIndex, ByVal NeedHighLight As Boolean) As List(Of Integer)


        Dim cgDatArray() As String
        Dim ChoiceList As List(Of String)
        Dim currentCGData As DeConjugaison
        Dim itemIdx As DBIndex
        Dim i As Integer
        Dim DeconjMode As List(Of Integer)
        Dim cgMode As String
        Dim MainCGTxt As String
        Dim mcg As frmMutiCG
        Dim CgDat As String = GetCGOrgLine(cgIdx)
        ' No stored data means no result, so Nothing is returned.
        If String.IsNullOrEmpty(CgDat) Then
            Return Nothing
        End If
        cgDatArray = CgDat.Split(CChar("!"))
        ' Split never returns Nothing; a length above 1 means at least one "!" was found.
        If (Not (cgDatArray Is Nothing) AndAlso cgDatArray.Length > 1) Then
            ChoiceList = New List(Of String)
            For i = 0 To cgDatArray.Length - 1
                ' A fresh index carrying only the word, so the same word is matched in every
                ' alternative.
                itemIdx = New DBIndex(DBEnums.RecordItem_TYPE.CONJUGAISON_Item, cgIdx.Word)
                currentCGData = New DeConjugaison
                DeconjMode = FormatCGDATA(cgDatArray(i), itemIdx, False, currentCGData)

                If (Not (DeconjMode Is Nothing) AndAlso DeconjMode.Count > 0) Then
                    ' DeconjMode(0) is always 0, so every label names the first category, with a
                    ' reflexive marker added where it applies.
                    cgMode = CGCategoryList(DeconjMode(0)).ToString()
                    If (currentCGData.IS_Sich) Then
                        cgMode = cgMode & " (反身动词)"
                    End If

                    MainCGTxt = currentCGData.CurrentCGOriginalForm
                    ChoiceList.Add(cgMode)
                    ChoiceList.Add(MainCGTxt)
                End If
            Next
            If (MultiCGIdx = -1) Then
                'show dialog
                mcg = New frmMutiCG(ChoiceList)
                ' The modal dialog's selectedIdx becomes the chosen alternative; the dialog is
                ' disposed after it is read.
                mcg.ShowDialog()
                Me.m_MultiCGIdx = mcg.selectedIdx
                mcg.Dispose()
            Else
                ' The result never exceeds the last alternative.
                Me.m_MultiCGIdx = Math.Min(cgDatArray.Length - 1, MultiCGIdx)
            End If
            CgDat = cgDatArray(m_MultiCGIdx)
        Else
            ' A single-alternative record resets the index so it does not keep a value from an
            ' earlier lookup.
            Me.m_MultiCGIdx = 0
        End If
        ' Me. is needed because the local currentCGData hides the field; the parsed result must
        ' land in the field that CG_Generate callers use.
        Return FormatCGDATA(CgDat, cgIdx, NeedHighLight, Me.currentCGData)

    End Function

End Class
End Namespace
