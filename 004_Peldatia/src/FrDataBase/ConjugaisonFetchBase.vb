' Builds French verb conjugation tables from a dictionary database and renders them as HTML or
' plain text. FindCG runs a binary search over the accent-stripped record index to find a verb's
' record. FormatCGDATA splits that record's '#' and '@' text into the caller's CGData grid and
' picks the row (WhichCg) that holds the word being looked up. CG_Generate or CG_GenerateAll then
' fill a template from that grid. The code uses two numberings: record rows 1–18 plus 99, and
' display positions 0–18; GetCgListIdx converts a row to a position. Rows 0–10 come from the
' record, while rows 11–18 are compound tenses built from an auxiliary plus the participle stored
' at (10,0).
#If DANDELION = "VDANDELION" Then

Imports Peldatia.FrDataBase.DBEnums

Namespace FrDataBase
''' <summary>
''' Derived classes supply the HTML templates; the shared DataOutput is released through Dispose.
''' </summary>
Public MustInherit Class ConjugaisonFetchBase
Implements IDisposable

#Region "Declaration"

    ''' <summary>
    ''' Source of both index entries and record text; created in the constructor and released in
    ''' Dispose, so every lookup below needs it still open.
    ''' </summary>
    Friend Database As DataOutput
    Public currentCGData As CGData
    Protected m_MultiCGIdx As Integer
    Protected m_CgHTMLTemple As String

    ''' <summary>
    ''' Filled on first access to CGCategoryList, in display order 0–18.
    ''' </summary>
    Private m_CGCategoryList As ArrayList ' GListCG()
    ''' <summary>
    ''' Position i labels the same tense as CGCategoryList(i); the last entry stands for the
    ''' all-tenses view.
    ''' </summary>
    Public mCgToolTip() As String = {"直陈式 现在时", "直陈式 过去时", "直陈式 未完成过去时", "直陈式 愈过去时", "直陈式 简单过去时", _
                                    "直陈式 先过去时", "直陈式 简单将来时", "先将来时", "虚拟 现在时", "虚拟 过去时", _
                                    "虚拟 未完成过去时", "虚拟 愈过去时", "条件式 现在时", "条件式 过去时", "命令式 现在时", _
                                    "命令式 过去时", "现在分词", "过去分词", "将所有变位放在一起显示"}
    ''' <summary>
    ''' Number of display categories; it bounds CgToolTip and sizes the category list.
    ''' </summary>
    Public Const CATEGORY_LEN As Integer = 19

#End Region

    Public Sub New(ByVal DictionaryName As String, ByVal motherPath As String)
        Database = New DataOutput(DictionaryName, motherPath)
    End Sub

    Public MustOverride ReadOnly Property CgHTMLTemple() As String
    Public MustOverride ReadOnly Property CgNoFoundTemple(ByVal NoFoundWord As String) As String

    Default Public ReadOnly Property CgToolTip(ByVal i As Integer) As String
        Get
            ' Any index outside 0–18 yields an empty label instead of throwing, so the text for
            ' @CGTYPE just has nothing after the French name.
            Select Case i
                Case 0 To CATEGORY_LEN - 1
                    Return mCgToolTip(i)
                Case Else
                    Return ""
            End Select
        End Get
    End Property


#Region "Conjugaison Fetch"

    '0. 直陈式 现在时    Indicatif Present                      1
    '1. 直陈式 过去时    Indicatif Passé Composé               11
    '2. 直陈式 未完成过去时    Indicatif Imparfait                 2
    '3. 直陈式 愈过去时  Indicatif Plus-que-parfait             12
    '4. 直陈式 简单过去时  Indicatif Passé Simple               3
    '5. 直陈式 先过去时  Indicatif Passé Antérieur             13
    '6. 直陈式 简单将来时 Indicatif Future Simple              4
    '7. 先将来时    Indicatif Future Antérieur                 14

    '8. 虚拟 现在时 Subjonctif Présent                         5
    '9. 虚拟 过去时 Subjonctif Passé                          15
    '10. 虚拟 未完成过去时  Subjonctif Imparfait               6
    '11. 虚拟 愈过去时  Subjonctif Plus-que-parfait           16

    '12. 条件式 现在时  Conditionnel Présent                   7
    '13. 条件式 过去时  Conditionnel Passé                    17

    '14. 命令式 现在时  Impératif Présent                      8
    '15. 命令式 过去时  Impératif Passé                       18

    '16. 现在分词       Participe Présent                     9
    '17. 过去分词       Participe Passé                       10
    '18. 将所有变位放在一起显示                               99


    Public Function GetCgListIdx(ByVal CategoryIdx As Integer) As Integer  ' 根据CategoryIdx 获取CgCatagoryList 数据结构索引值

        ' Maps a record row (WhichCg) to its display position, interleaving simple and compound
        ' tenses. Rows 1–9 go to even slots: 3 gives 3*2-2 = 4. Rows 11–18 go to odd slots: 13
        ' gives (13-10)*2-1 = 5. Row 10 goes to 17, and 99 goes to 18. Zero and negatives give 0,
        ' and any other value leaves the function with Integer's default 0.
        Select Case CategoryIdx
            Case Is < 1
                Return 0
            Case 10
                Return 17
            Case 1 To 9
                Return (CategoryIdx * 2) - 2
            Case 11 To 18
                Return ((CategoryIdx - 10) * 2) - 1
            Case 99
                Return 18
            Case Else

        End Select


    End Function


    ''' <summary>
    ''' Callers pass a display position, normally a GetCgListIdx result. 99 is also accepted as an
    ''' alias for the last entry.
    ''' </summary>
    Public ReadOnly Property CGCategoryList(ByVal idx As Integer) As GListCG
        Get
            ' Built once, lazily; each entry pairs a French label with the record row that
            ' GetCgListIdx maps back to this same position.
            If m_CGCategoryList Is Nothing Then

                m_CGCategoryList = New ArrayList(CATEGORY_LEN)
                m_CGCategoryList.Add(New GListCG("Indicatif Présent", 1))
                m_CGCategoryList.Add(New GListCG("Indicatif Passé Composé", 11))
                m_CGCategoryList.Add(New GListCG("Indicatif Imparfait", 2))
                m_CGCategoryList.Add(New GListCG("Indicatif Plus-que-parfait", 12))
                m_CGCategoryList.Add(New GListCG("Indicatif Passé Simple", 3))
                m_CGCategoryList.Add(New GListCG("Indicatif Passé Antérieur", 13))
                m_CGCategoryList.Add(New GListCG("Indicatif Future Simple", 4))
                m_CGCategoryList.Add(New GListCG("Indicatif Future Antérieur", 14))

                m_CGCategoryList.Add(New GListCG("Subjonctif Présent", 5))
                m_CGCategoryList.Add(New GListCG("Subjonctif Passé", 15))
                m_CGCategoryList.Add(New GListCG("Subjonctif Imparfait", 6))
                m_CGCategoryList.Add(New GListCG("Subjonctif Plus-que-parfait", 16))

                m_CGCategoryList.Add(New GListCG("Conditionnel Présent", 7))
                m_CGCategoryList.Add(New GListCG("Conditionnel Passé", 17))

                m_CGCategoryList.Add(New GListCG("Impératif Présent", 8))
                m_CGCategoryList.Add(New GListCG("Impératif Passé", 18))

                m_CGCategoryList.Add(New GListCG("Participe Présent", 9))
                m_CGCategoryList.Add(New GListCG("Participe Passé", 10))
                m_CGCategoryList.Add(New GListCG("Toutes les conjugaisons", 99))

            End If

            ' Returns Nothing for positions other than 0–18 and 99, so ToString on the result
            ' needs an index within that range.
            Select Case idx
                Case 99
                    Return CType(m_CGCategoryList(18), GListCG)
                Case 0 To 18
                    Return CType(m_CGCategoryList(idx), GListCG)
                Case Else
                    Return Nothing
            End Select
        End Get
    End Property

#Region "Generate Conjugaison"

    Private Sub CGWriteCaraTxt(ByRef cgMainTmp As String, ByRef currentCGData As CGData)

        ' Column 7 of row 0 holds the verb group. "4" marks an auxiliary, and any other value is
        ' printed as the group number; for example "2" yields 第2组动词.
        If currentCGData.cgStructure(0, 7) = "4" Then
            cgMainTmp = cgMainTmp.Replace("@GROUP", "助动词 (Auxiliaire)")
        Else
            cgMainTmp = cgMainTmp.Replace("@GROUP", "第" & currentCGData.cgStructure(0, 7) & "组动词")
        End If

        ' The usage lines are built from flags in row 0. Column 1 is the auxiliary ("1" for être,
        ' "2" for either). Columns 2, 3 and 4 mark transitive, intransitive and pronominal use.
        ' Characters 3 and 4 of column 6 mark h aspiré and impersonal use.
        Dim usage As String = ""
        Try
            If currentCGData.cgStructure(0, 1) = "1" Then
                usage &= "<BR>必须使用être作为助动词<BR>"
            ElseIf currentCGData.cgStructure(0, 1) = "2" Then
                usage &= "<BR>根据语意不同，可以使用avoir或者être作为助动词(这里仅列出了avoir)<BR>"
            End If
            If currentCGData.cgStructure(0, 2) = "1" Then usage &= "可作为及物动词(Verb Transitif)<BR>"
            If currentCGData.cgStructure(0, 3) = "1" Then usage &= "可作为不及物动词(Verb Intransitif)<BR>"
            ' Substring throws when column 6 is shorter than four characters. Catch absorbs that,
            ' so only the lines already added are kept and the 可用作 prefix is not inserted.
            If currentCGData.cgStructure(0, 6).Substring(3, 1) = "1" Then usage &= "无人称动词(Verb Impersonnel)<BR>"
            If currentCGData.cgStructure(0, 6).Substring(2, 1) = "1" Then usage &= "嘘音h(h aspiré)不能与前面的词联颂<BR>"
            If currentCGData.cgStructure(0, 4) = "1" Then usage &= "可作为代动词(Verb Pronominal) <BR>" _
            & "<b>注意：</b>当该动词作为代动词与se连用时，需要使用être作为助动词，其变位方法会与上述有所不同; "
            ' The prefix is added only when at least one flag matched, so a verb with no flags
            ' leaves @UTILISATION empty.
            If usage <> "" Then usage = usage.Insert(0, "可用作：")

        Catch
        Finally
            ' Runs even after an exception, so the placeholder is always replaced and never
            ' reaches the output.
            cgMainTmp = cgMainTmp.Replace("@UTILISATION", usage)
        End Try

    End Sub

    ''' <summary>
    ''' Lines of record 1, split on carriage returns and loaded on first use. Index idx holds
    ''' per-verb hints, and indices 87–102 hold one tense note for each display position 0–15.
    ''' </summary>
    Private _cgCara As List(Of String)
    Public ReadOnly Property cgCaraArray(ByVal idx As Integer, ByVal mWhichCg As Integer) As String
        Get
            If _cgCara Is Nothing Then
                ' Record 1 of the database is read as the hint text, not as a verb.
                Dim cgIndex As DBIndex = Database.ReadIndex(1)
                Dim cgDic As DicData = Database.ReadData(cgIndex)
                _cgCara = New List(Of String)(cgDic.Exp.Split(Chr(13)))
            End If
            Dim mainverbcaraidx As Integer = GetCgListIdx(mWhichCg)

            Dim ret As String
            If mainverbcaraidx < 16 Then
                ret = _cgCara(87 + mainverbcaraidx)
            End If
            ' When the tense note was skipped, ret is still Nothing, which VB's & operator treats
            ' as an empty string.
            ret &= "<P><strong>动词提示：</strong></P>"
            ret &= _cgCara(idx)
            Return ret
        End Get
    End Property


#End Region


#End Region


#Region "Format Conjugaison"


    Private Sub AppendSuffix(ByVal pWhichCg As Integer, ByRef cgExp As String, ByRef currentCGData As CGData)

        ' Switches on the grid's own WhichCg, adding a stem or reference-form line after the forms
        ' for five simple tenses.
        Select Case currentCGData.WhichCg
            Case 2
                ' For the imparfait, the stem is the present "nous" form minus "ons": "finissons"
                ' gives "finiss-". être is skipped, and a form without "ons" adds nothing.
                If currentCGData.cgStructure(0, 0) <> "être" Then
                    Dim str As String = currentCGData.cgStructure(1, 3)
                    If str.EndsWith("ons") Then
                        cgExp &= "<P>词根："
                        cgExp &= str.Substring(0, str.Length - 3)
                        cgExp &= "-</P>"
                    End If
                End If
            ' For the future, the stem is the tu form minus "as": "finiras" gives "finir-".
            Case 4
                Dim str As String = currentCGData.cgStructure(4, 1)
                If str.EndsWith("as") Then
                    cgExp &= "<P>词根："
                    cgExp &= str.Substring(0, str.Length - 2)
                    cgExp &= "-</P>"
                End If
            ' The présent du subjonctif shows the present-indicative third-person plural (row 1,
            ' column 5) for reference.
            Case 5
                cgExp &= "<P>对应现在时复数第三人称："
                cgExp &= currentCGData.cgStructure(1, 5)
                cgExp &= "</P>"
            ' The imparfait du subjonctif shows the passé simple tu form (row 3, column 1).
            Case 6
                cgExp &= "<P>对应简单过去时(Passé Simple)第二人称单数："
                cgExp &= currentCGData.cgStructure(3, 1)
                cgExp &= "</P>"
            ' For the conditional, the stem is the tu form minus "ais": "finirais" gives "finir-".
            Case 7
                Dim str As String = currentCGData.cgStructure(7, 1)
                If str.EndsWith("ais") Then
                    cgExp &= "<P>词根："
                    cgExp &= str.Substring(0, str.Length - 3)
                    cgExp &= "-</P>"
                End If
        End Select
    End Sub

    Private Sub CG0(ByRef cgExplainTmp As String, ByRef currentCGData As CGData)
        ' A first-person form stored with its elided pronoun, such as "j'ai", is printed as is;
        ' otherwise "Je " is put in front. Mid$ is 1-based, so this reads the first two
        ' characters.
        If Mid$(currentCGData.cgStructure(currentCGData.WhichCg, 0), 1, 2) <> "j'" Then
            cgExplainTmp &= "Je " & currentCGData.cgStructure(currentCGData.WhichCg, 0)
        Else
            cgExplainTmp &= currentCGData.cgStructure(currentCGData.WhichCg, 0)
        End If

        cgExplainTmp &= "<BR>" & vbTab & "Tu " & currentCGData.cgStructure(currentCGData.WhichCg, 1)
        cgExplainTmp &= "<BR>" & vbTab & "Il " & currentCGData.cgStructure(currentCGData.WhichCg, 2)
        cgExplainTmp &= "<BR>" & vbTab & "Nous " & currentCGData.cgStructure(currentCGData.WhichCg, 3)
        cgExplainTmp &= "<BR>" & vbTab & "Vous " & currentCGData.cgStructure(currentCGData.WhichCg, 4)
        cgExplainTmp &= "<BR>" & vbTab & "Ils " & currentCGData.cgStructure(currentCGData.WhichCg, 5)
    End Sub
    ''' <summary>
    ''' Used for the two participle rows, which hold a single form in column 0.
    ''' </summary>
    Private Sub CG1(ByRef cgExplainTmp As String, ByRef currentCGData As CGData)
        cgExplainTmp &= currentCGData.cgStructure(currentCGData.WhichCg, 0)
    End Sub
    Private Sub CG2(ByRef cgExplainTmp As String, ByRef currentCGData As CGData)
        ' The imperative row holds only three forms (tu, nous, vous) in columns 0–2.
        cgExplainTmp &= "(Tu) " + currentCGData.cgStructure(currentCGData.WhichCg, 0) + "<BR>" & vbTab & "(Nous) " & currentCGData.cgStructure(currentCGData.WhichCg, 1) + "<BR>" & vbTab & "(Vous) " & currentCGData.cgStructure(currentCGData.WhichCg, 2)
    End Sub
    Private Sub CG3(ByRef cgExplainTmp As String, ByRef currentCGData As CGData)
        ' Same elision rule as CG0, with "Que" in front for the subjunctive.
        If Mid$(currentCGData.cgStructure(currentCGData.WhichCg, 0), 1, 2) <> "j'" Then
            cgExplainTmp &= "Que je " & currentCGData.cgStructure(currentCGData.WhichCg, 0)
        Else
            cgExplainTmp &= "Que " & currentCGData.cgStructure(currentCGData.WhichCg, 0)
        End If

        cgExplainTmp &= "<BR>" & vbTab & "Que tu " & currentCGData.cgStructure(currentCGData.WhichCg, 1)
        cgExplainTmp &= "<BR>" & vbTab & "Qu'il " & currentCGData.cgStructure(currentCGData.WhichCg, 2)
        cgExplainTmp &= "<BR>" & vbTab & "Que nous " & currentCGData.cgStructure(currentCGData.WhichCg, 3)
        cgExplainTmp &= "<BR>" & vbTab & "Que vous " & currentCGData.cgStructure(currentCGData.WhichCg, 4)
        cgExplainTmp &= "<BR>" & vbTab & "Qu'ils " & currentCGData.cgStructure(currentCGData.WhichCg, 5)
    End Sub
    Private Sub CG4(ByRef cgExplainTmp As String, ByRef currentCGData As CGData)
        ' A "-" as the first present-indicative form marks a verb with no conjugated forms. The
        ' resource text then replaces the whole compound listing. CG5 through CG11 use the same
        ' test.
        If currentCGData.cgStructure(1, 0) = "-" Then
            cgExplainTmp &= Peldatia.FrResource.GetText("HtmlTemple.CGNul")
        Else
            ' Column 1 of row 0 equal to "1" selects être, with an "s" for plural agreement on the
            ' participle at (10,0). Any other value, including "2", falls to avoir, which matches
            ' the note in CGWriteCaraTxt that only avoir is listed.
            If currentCGData.cgStructure(0, 1) = "1" Then
                cgExplainTmp &= "Je suis " & currentCGData.cgStructure(10, 0) & "<BR>" & vbTab & "Tu es " & currentCGData.cgStructure(10, 0) & "<BR>" & vbTab & _
                                  "Il est " & currentCGData.cgStructure(10, 0) & "<BR>" & vbTab & "Nous sommes " & currentCGData.cgStructure(10, 0) & "s" & "<BR>" & vbTab & _
                                  "Vous êtes " & currentCGData.cgStructure(10, 0) & "s" & "<BR>" & vbTab & "Ils sont " & currentCGData.cgStructure(10, 0) & "s"
            Else
                cgExplainTmp &= "J'ai " & currentCGData.cgStructure(10, 0) & "<BR>" & vbTab & "Tu as " & currentCGData.cgStructure(10, 0) & "<BR>" & vbTab & _
                                    "Il a " & currentCGData.cgStructure(10, 0) & "<BR>" & vbTab & "Nous avons " & currentCGData.cgStructure(10, 0) & "<BR>" & vbTab & _
                                    "Vous avez " & currentCGData.cgStructure(10, 0) & "<BR>" & vbTab & "Ils ont " & currentCGData.cgStructure(10, 0)

            End If
        End If
    End Sub
    Private Sub CG5(ByRef cgExplainTmp As String, ByRef currentCGData As CGData)
        If currentCGData.cgStructure(1, 0) = "-" Then
            cgExplainTmp &= Peldatia.FrResource.GetText("HtmlTemple.CGNul")
        Else
            If currentCGData.cgStructure(0, 1) = "1" Then
                cgExplainTmp &= "J'étais " & currentCGData.cgStructure(10, 0) & "<BR>" & vbTab & "Tu étais " & currentCGData.cgStructure(10, 0) & "<BR>" & vbTab & _
                                  "Il était " & currentCGData.cgStructure(10, 0) & "<BR>" & vbTab & "Nous étions " & currentCGData.cgStructure(10, 0) & "s" & "<BR>" & vbTab & _
                                  "Vous étiez " & currentCGData.cgStructure(10, 0) & "s" & "<BR>" & vbTab & "Ils étaient " & currentCGData.cgStructure(10, 0) & "s"
            Else
                cgExplainTmp &= "J'avais " & currentCGData.cgStructure(10, 0) & "<BR>" & vbTab & "Tu avais " & currentCGData.cgStructure(10, 0) & "<BR>" & vbTab & _
                                    "Il avait " & currentCGData.cgStructure(10, 0) & "<BR>" & vbTab & "Nous avions " & currentCGData.cgStructure(10, 0) & "<BR>" & vbTab & _
                                    "Vous aviez " & currentCGData.cgStructure(10, 0) & "<BR>" & vbTab & "Ils avaient " & currentCGData.cgStructure(10, 0)
            End If
        End If
    End Sub
    Private Sub CG6(ByRef cgExplainTmp As String, ByRef currentCGData As CGData)
        If currentCGData.cgStructure(1, 0) = "-" Then
            cgExplainTmp &= Peldatia.FrResource.GetText("HtmlTemple.CGNul")
        Else
            If currentCGData.cgStructure(0, 1) = "1" Then
                cgExplainTmp &= "Je fus " & currentCGData.cgStructure(10, 0) & "<BR>" & vbTab & "Tu fus " & currentCGData.cgStructure(10, 0) & "<BR>" & vbTab & _
                                  "Il fut " & currentCGData.cgStructure(10, 0) & "<BR>" & vbTab & "Nous fûmes " & currentCGData.cgStructure(10, 0) & "s" & "<BR>" & vbTab & _
                                  "Vous fûtes " & currentCGData.cgStructure(10, 0) & "s" & "<BR>" & vbTab & "Ils furent " & currentCGData.cgStructure(10, 0) & "s"
            Else
                cgExplainTmp &= "J'eus " & currentCGData.cgStructure(10, 0) & "<BR>" & vbTab & "Tu eus " & currentCGData.cgStructure(10, 0) & "<BR>" & vbTab & _
                                    "Il eut " & currentCGData.cgStructure(10, 0) & "<BR>" & vbTab & "Nous eûmes " & currentCGData.cgStructure(10, 0) & "<BR>" & vbTab & _
                                    "Vous eûtes " & currentCGData.cgStructure(10, 0) & "<BR>" & vbTab & "Ils eurent " & currentCGData.cgStructure(10, 0)
            End If
        End If
    End Sub
    Private Sub CG7(ByRef cgExplainTmp As String, ByRef currentCGData As CGData)
        If currentCGData.cgStructure(1, 0) = "-" Then
            cgExplainTmp &= Peldatia.FrResource.GetText("HtmlTemple.CGNul")
        Else
            If currentCGData.cgStructure(0, 1) = "1" Then
                cgExplainTmp &= "Je serai " & currentCGData.cgStructure(10, 0) & "<BR>" & vbTab & "Tu seras " & currentCGData.cgStructure(10, 0) & "<BR>" & vbTab & _
                                  "Il sera " & currentCGData.cgStructure(10, 0) & "<BR>" & vbTab & "Nous serons " & currentCGData.cgStructure(10, 0) & "s" & "<BR>" & vbTab & _
                                  "Vous serez " & currentCGData.cgStructure(10, 0) & "s" & "<BR>" & vbTab & "Ils seront " & currentCGData.cgStructure(10, 0) & "s"
            Else
                cgExplainTmp &= "J'aurai " & currentCGData.cgStructure(10, 0) & "<BR>" & vbTab & "Tu auras " & currentCGData.cgStructure(10, 0) & "<BR>" & vbTab & _
                                    "Il aura " & currentCGData.cgStructure(10, 0) & "<BR>" & vbTab & "Nous aurons " & currentCGData.cgStructure(10, 0) & "<BR>" & vbTab & _
                                    "Vous aurez " & currentCGData.cgStructure(10, 0) & "<BR>" & vbTab & "Ils auront " & currentCGData.cgStructure(10, 0)
            End If
        End If
    End Sub
    Private Sub CG8(ByRef cgExplainTmp As String, ByRef currentCGData As CGData)
        If currentCGData.cgStructure(1, 0) = "-" Then
            cgExplainTmp &= Peldatia.FrResource.GetText("HtmlTemple.CGNul")
        Else
            If currentCGData.cgStructure(0, 1) = "1" Then
                cgExplainTmp &= "Que je sois " & currentCGData.cgStructure(10, 0) & "<BR>" & vbTab & "Que tu sois " & currentCGData.cgStructure(10, 0) & "<BR>" & vbTab & _
                                  "Qu'il soit " & currentCGData.cgStructure(10, 0) & "<BR>" & vbTab & "Que nous soyons " & currentCGData.cgStructure(10, 0) & "s" & "<BR>" & vbTab & _
                                  "Que vous soyez " & currentCGData.cgStructure(10, 0) & "s" & "<BR>" & vbTab & "Qu'ils soient " & currentCGData.cgStructure(10, 0) & "s"
            Else
                cgExplainTmp &= "Que j'aie " & currentCGData.cgStructure(10, 0) & "<BR>" & vbTab & "Que tu aies " & currentCGData.cgStructure(10, 0) & "<BR>" & vbTab & _
                                    "Qu'il ait " & currentCGData.cgStructure(10, 0) & "<BR>" & vbTab & "Que nous ayons " & currentCGData.cgStructure(10, 0) & "<BR>" & vbTab & _
                                    "Que vous ayez " & currentCGData.cgStructure(10, 0) & "<BR>" & vbTab & "Qu'ils aient " & currentCGData.cgStructure(10, 0)
            End If
        End If
    End Sub
    Private Sub CG9(ByRef cgExplainTmp As String, ByRef currentCGData As CGData)
        If currentCGData.cgStructure(1, 0) = "-" Then
            cgExplainTmp &= Peldatia.FrResource.GetText("HtmlTemple.CGNul")
        Else
            If currentCGData.cgStructure(0, 1) = "1" Then
                cgExplainTmp &= "Que je fusse " & currentCGData.cgStructure(10, 0) & "<BR>" & vbTab & "Que tu fusses " & currentCGData.cgStructure(10, 0) & "<BR>" & vbTab & _
                                  "Qu'il fût " & currentCGData.cgStructure(10, 0) & "<BR>" & vbTab & "Que nous fussions " & currentCGData.cgStructure(10, 0) & "s" & "<BR>" & vbTab & _
                                  "Que vous fussiez " & currentCGData.cgStructure(10, 0) & "s" & "<BR>" & vbTab & "Qu'ils fussent " & currentCGData.cgStructure(10, 0) & "s"
            Else
                cgExplainTmp &= "Que j'eusse " & currentCGData.cgStructure(10, 0) & "<BR>" & vbTab & "Que tu eusses " & currentCGData.cgStructure(10, 0) & "<BR>" & vbTab & _
                                    "Qu'il eût " & currentCGData.cgStructure(10, 0) & "<BR>" & vbTab & "Que nous eussions " & currentCGData.cgStructure(10, 0) & "<BR>" & vbTab & _
                                    "Que vous eussiez " & currentCGData.cgStructure(10, 0) & "<BR>" & vbTab & "Qu'ils eussent " & currentCGData.cgStructure(10, 0)
            End If
        End If
    End Sub
    Private Sub CG10(ByRef cgExplainTmp As String, ByRef currentCGData As CGData)
        If currentCGData.cgStructure(1, 0) = "-" Then
            cgExplainTmp &= Peldatia.FrResource.GetText("HtmlTemple.CGNul")
        Else
            If currentCGData.cgStructure(0, 1) = "1" Then
                ' Lists both forms of the conditionnel passé on each line, with "(s)" marking
                ' optional plural agreement for être.
                cgExplainTmp &= "Je serais / je fusse " & currentCGData.cgStructure(10, 0) & "<BR>" & vbTab & "Tu serais / fusses " & currentCGData.cgStructure(10, 0) & "<BR>" & vbTab & _
                                  "Il serait / fût " & currentCGData.cgStructure(10, 0) & "<BR>" & vbTab & "Nous serions / fussions " & currentCGData.cgStructure(10, 0) & "(s)" & "<BR>" & vbTab & _
                                  "Vous seriez / fussiez " & currentCGData.cgStructure(10, 0) & "(s)" & "<BR>" & vbTab & "Ils seraient / fussent " & currentCGData.cgStructure(10, 0) & "(s)"
            Else
                cgExplainTmp &= "J'aurais / j'eusse " & currentCGData.cgStructure(10, 0) & "<BR>" & vbTab & "Tu aurais / eusses " & currentCGData.cgStructure(10, 0) & "<BR>" & vbTab & _
                                    "Il aurait / eût " & currentCGData.cgStructure(10, 0) & "<BR>" & vbTab & "Nous aurions / eussions " & currentCGData.cgStructure(10, 0) & "<BR>" & vbTab & _
                                    "Vous auriez / eussiez " & currentCGData.cgStructure(10, 0) & "<BR>" & vbTab & "Ils auraient / eussent " & currentCGData.cgStructure(10, 0)
            End If
        End If
    End Sub
    Private Sub CG11(ByRef cgExplainTmp As String, ByRef currentCGData As CGData)
        If currentCGData.cgStructure(1, 0) = "-" Then
            cgExplainTmp &= Peldatia.FrResource.GetText("HtmlTemple.CGNul")
        Else
            If currentCGData.cgStructure(0, 1) = "1" Then
                cgExplainTmp &= "(Tu) sois " & currentCGData.cgStructure(10, 0) & "<BR>" & vbTab & "(Nous) soyons " & currentCGData.cgStructure(10, 0) & "s" & "<BR>" & vbTab & _
                                  "(Vous) soyez " & currentCGData.cgStructure(10, 0) & "s"
            Else
                cgExplainTmp &= "(Tu) aie " & currentCGData.cgStructure(10, 0) & "<BR>" & vbTab & "(Nous) ayons " & currentCGData.cgStructure(10, 0) & "<BR>" & vbTab & _
                                    "(Vous) ayez " & currentCGData.cgStructure(10, 0)
            End If
        End If
    End Sub

    ' Get Original line of Conjugaison at cgIdx
    Public Function GetCGIdx(ByVal RecordId As Integer) As DBIndex
        ' Each index entry is tagged CONJUGAISON_Item, which FormatCGDATA later reads as "no row
        ' chosen yet".
        Dim Idx As DBIndex = Database.ReadIndex(RecordId)
        Idx.RecordType = RECORDITEM_TYPE.CONJUGAISON_Item
        Return Idx
    End Function

    ' Find cg idx , input the infinitif form of the verb, out put the first pointer of that cg
    Public Function FindCG(ByVal Verb As String) As DBIndex
        ' In VB an empty string also equals Nothing, so blank input returns Nothing before any
        ' search.
        If Verb = Nothing Then Return Nothing
        ' The key is normalised the same way as the index so that MyCompare ordering holds during
        ' the binary search.
        Verb = IndexOprt.RemoveAccentForIdx(Verb).Trim
        FindCG = FindCGByIdx(Verb)
        If FindCG Is Nothing Then Return Nothing
        ' FindCGByIdx returns the nearest record when it finds no exact match, so only an
        ' identical Idx is accepted.
        If FindCG.Idx = Verb Then Return FindCG
        ' A retry strips a trailing "es" or "e" once, so "aimes" and "aime" both retry as "aim".
        ' Any other ending gives up.
        If Verb.EndsWith("es") Then
            Verb = Verb.Remove(Verb.Length - 2, 2)
        ElseIf Verb.EndsWith("e") Then
            Verb = Verb.Remove(Verb.Length - 1, 1)
        Else
            Return Nothing
        End If
        ' The second search is also accepted only on an exact Idx match.
        FindCG = FindCGByIdx(Verb)
        If FindCG.Idx = Verb Then
            Return FindCG
        Else
            Return Nothing
        End If
    End Function

    Private Function FindCGByIdx(ByVal CGToFind As String) As DBIndex
        ' Binary search over records 1..RecordCount. It needs the index sorted in the order that
        ' IndexOprt.MyCompare defines.
        Dim CompRes As Integer, Bottom As Integer = 1 '１基点dic索引下限
        Dim Top As Integer = Database.RecordCount  'ultimo record della tabella

        Dim Middle As Integer
        Dim midCGPos As DBIndex
        FindCGByIdx = Nothing

        Do While Bottom <= Top
            Middle = (Bottom + Top) \ 2
            midCGPos = GetCGIdx(Middle)
            CompRes = IndexOprt.MyCompare(midCGPos.Idx, CGToFind)
            If CompRes = 0 Then
                Return midCGPos
            ElseIf CompRes < 0 Then
                Bottom = Middle + 1
            Else
                Top = Middle - 1
            End If
        Loop
        ' With no exact match this is the last record probed, a near neighbour of the key. It is
        ' Nothing only when RecordCount is below 1 and the loop never runs.
        Return midCGPos
    End Function

#Region "Get CG Verb Original Form"

    ''' <summary>
    ''' Lists the infinitive of each verb whose conjugation contains the index word, and appends one
    ''' tense label per verb to VerbCategory. The label is Chinese when chineseCat is set, French
    ''' otherwise. VerbCategory is created if the caller passed Nothing.
    ''' </summary>
    Public Function GetCGOrgVerb(ByVal cgIdx As DBIndex, ByRef VerbCategory As List(Of String), Optional ByVal chineseCat As Boolean = False) As List(Of String)
        Dim pCgOriginalVerb As New List(Of String)
        ' four colum  <category>#<infinitif form of the verb>@<asc of the verb index>
        If VerbCategory Is Nothing Then VerbCategory = New List(Of String)

        Dim cgdic As DicData = Database.ReadData(cgIdx)
        Dim verborg As String = cgdic.Exp
        ' Matching on "@word@" accepts only a whole form between delimiters, never a substring of
        ' a longer form.
        Dim commoncg As String = "@" & cgIdx.Idx & "@"
        ' Dropping "j'" lets "ai" match the stored "j'ai". Turning "#" into "#@" puts a leading
        ' "@" on the first form of every column, so that form can match "@word@" as well.
        verborg = verborg.Replace("j'", "").Replace("#", "#@")

        ' A record can hold several conjugation lines separated by "!", one per verb that shares
        ' the indexed form.
        Dim orgcgs() As String = verborg.Split("!")
        Dim iorgcgs As Integer, cgtype As Integer, iNolinetype As Integer

        For iorgcgs = 0 To orgcgs.Length - 1
            Dim nopuncstring As String = IndexOprt.RemoveAccentForIdx(orgcgs(iorgcgs))
            Dim eachcglinetype() As String = nopuncstring.Split("#")

            ' Columns are tried from 10 down to 0, and Exit For keeps only the first hit. A form
            ' present in several columns is therefore labelled with its highest-numbered one, and
            ' each line adds at most one entry. Each line must have at least eleven '#'-separated
            ' columns.
            For cgtype = 10 To 0 Step -1
                If InStr(eachcglinetype(cgtype), commoncg) > 0 Then
                    If chineseCat Then
                        VerbCategory.Add(mCgToolTip(GetCgListIdx(cgtype)).ToString)
                    Else
                        VerbCategory.Add(CGCategoryList(GetCgListIdx(cgtype)).ToString)
                    End If
                    ' The infinitive is taken from the unstripped line as everything before its
                    ' first "@", so accents are kept.
                    pCgOriginalVerb.Add(orgcgs(iorgcgs).Substring(0, InStr(orgcgs(iorgcgs), "@") - 1))
                    Exit For
                End If
            Next
        Next

        Return pCgOriginalVerb
    End Function
#End Region

    ''' <summary>
    ''' Returns the record text unparsed, in the same '!', '#' and '@' layout that the other methods
    ''' split.
    ''' </summary>
    Public Function GetCGOrgLine(ByVal cgIdx As DBIndex) As String
        Return Database.ReadData(cgIdx).Exp
    End Function

    ' Return the indexes of the GListCG categories which contain this Cg
    Public Function FormatCGDATA(ByVal cgExp As String, ByVal cgIdx As DBIndex, ByVal NeedHighLight As Boolean, ByRef currentCGData As CGData) As List(Of Integer)
        ' Fills cgStructure from one conjugation line: '#' separates rows 0–10, and '@' separates
        ' the forms within a row. It sets WhichCg to the first row containing cgIdx.Word and
        ' returns the display position of each row where the word occurs.
        Dim pManyLine, pLen As Integer, WasFound As Boolean
        Dim m_haspronoms As Boolean
        Dim pCgCategoryList As New List(Of Integer)

        ' 0.    直陈式 现在时                            1
        ' 1.    直陈式 过去时                            11
        ' 2.    直陈式 过去未完成时                       2

        ' 3.    直陈式 愈过去时                           12

        ' 4.    直陈式 简单过去时                         3
        ' 5.    直陈式 先过去时                           13
        '
        ' 6.    直陈式 简单将来时                         4
        ' 7.    先将来时                                 14
        ' 8.    虚拟 现在时                               5
        ' 9.    虚拟 过去时                             15
        ' 10.   虚拟 未完成过去时                          6
        ' 11.   虚拟 愈过去时                             16
        ' 12.   条件式 现在时                            7
        ' 13.   条件式 过去时                             17
        ' 14.   命令式 现在时                              8
        ' 15.   命令式 过去时                             18
        '16.    现在分词                                 9
        '17.    过去分词                                10

        Dim LastCGCategory As Integer = -1


        Dim CompartiArray() As String = cgExp.Split("#")
        ' An "m'" in the present-indicative row marks the line as pronominal.
        If InStr(CompartiArray(1), "m'") > 0 Then m_haspronoms = True

        For pManyLine = 0 To 10
            Dim VerboStringArray() As String = CompartiArray(pManyLine).Split("@") ' lista degli elementi coniugati in ogni verbo
            ' The loop stops one short of the last split element, so text after a row's final '@'
            ' is never stored or matched.
            For pLen = 0 To VerboStringArray.GetUpperBound(0) - 1
                If m_haspronoms Then
                    ' In the pronominal case, rows 1–7 get "nous " and "vous " prefixed in columns
                    ' 3 and 4 of the stored display text. The matching below still uses the
                    ' unprefixed form.
                    If pManyLine > 0 AndAlso pManyLine < 8 AndAlso pLen = 3 Then
                        currentCGData.cgStructure(pManyLine, pLen) = "nous " & VerboStringArray(pLen)
                    ElseIf pManyLine > 0 AndAlso pManyLine < 8 AndAlso pLen = 4 Then
                        currentCGData.cgStructure(pManyLine, pLen) = "vous " & VerboStringArray(pLen)
                    Else
                        currentCGData.cgStructure(pManyLine, pLen) = VerboStringArray(pLen)
                    End If
                Else
                    currentCGData.cgStructure(pManyLine, pLen) = VerboStringArray(pLen)
                End If

                ' Only the copy used for matching loses its elided prefix ("j'ai" becomes "ai");
                ' cgStructure keeps the full form. Forms of three characters or fewer, such as
                ' "j'y", are left whole.
                If VerboStringArray(pLen).Length > 3 AndAlso VerboStringArray(pLen).Substring(1, 1) = "'" Then VerboStringArray(pLen) = VerboStringArray(pLen).Substring(2) ' Eviter les lettres contraction comme j'ai, m'ai, t'en

                If IndexOprt.RemoveAccentForIdx(VerboStringArray(pLen)) = cgIdx.Word Then
                    ' (0,0) is the infinitive used for the @HEADTEXT heading, so it is never
                    ' wrapped in highlight markup.
                    If NeedHighLight AndAlso Not (pManyLine = 0 AndAlso pLen = 0) Then
                        currentCGData.cgStructure(pManyLine, pLen) = GetHighLightLine(currentCGData.cgStructure(pManyLine, pLen), VerboStringArray(pLen))
                    End If

                    ' Only the first matching row sets WhichCg; later matches add categories but
                    ' do not move it.
                    If WasFound = False Then currentCGData.WhichCg = pManyLine
                    WasFound = True

                    ' A match in row 0 is shown as the present indicative (row 1).
                    If currentCGData.WhichCg = 0 Then currentCGData.WhichCg = 1
                    ' Rows are visited in order, so each row adds its position at most once. Rows
                    ' 0 and 1 both map to position 0, so matching in both adds 0 twice.
                    If LastCGCategory <> pManyLine Then
                        LastCGCategory = pManyLine
                        pCgCategoryList.Add(GetCgListIdx(pManyLine))
                    End If
                End If
            Next pLen
        Next pManyLine

        ' An index fresh from GetCGIdx carries CONJUGAISON_Item and receives the row just found.
        ' Any other RecordType is treated as a row already chosen, and it overrides what the scan
        ' found.
        If cgIdx.RecordType = RECORDITEM_TYPE.CONJUGAISON_Item Then
            cgIdx.RecordType = currentCGData.WhichCg
        Else
            currentCGData.WhichCg = cgIdx.RecordType
        End If

        Return pCgCategoryList
    End Function

    ' Style the cg verb using the Special HighLight Method , 
    Friend Overridable Function GetHighLightLine(ByVal s As String, ByVal mode As String) As String
        ' Wraps every occurrence of mode within s, so "j'ai" with mode "ai" becomes "j'" followed
        ' by the wrapped "ai".
        Return s.Replace(mode, "<span class=""HighLightCG"">" & mode & "</span>")
    End Function

    Public Function LocateWhichCG(ByRef CgTxt As String, ByRef currentCGData As CGData) As Integer
        Dim ipCGmajor As Integer
        'locate which cg form in the columns
        For ipCGmajor = 0 To 10
            Dim ipCGminor As Integer
            For ipCGminor = 0 To 8
                ' Empty cells equal Nothing in VB string comparison and are skipped. Comparing
                ' against "j'" plus CgTxt lets the bare "ai" find the stored "j'ai".
                If (currentCGData.cgStructure(ipCGmajor, ipCGminor) <> Nothing) AndAlso (IndexOprt.RemoveAccentForIdx(currentCGData.cgStructure(ipCGmajor, ipCGminor)) = CgTxt OrElse IndexOprt.RemoveAccentForIdx(currentCGData.cgStructure(ipCGmajor, ipCGminor)) = "j'" & CgTxt) Then
                    ' On a match, CgTxt is rewritten to the stored form with its accents and any
                    ' prefix kept.
                    CgTxt = currentCGData.cgStructure(ipCGmajor, ipCGminor).Trim
                    currentCGData.WhichCg = ipCGmajor
                    Return GetCgListIdx(ipCGmajor)
                End If
            Next ipCGminor
        Next ipCGmajor
        ' Nothing converts to 0 here, the same value a match in row 0 or row 1 returns.
        Return Nothing
    End Function


    Sub CG_GenerateBody(ByRef currentCGData As CGData, ByRef cgExplainTmp As String)
        ' Dispatches on the record row. Rows 0 and 99, or any row not listed, add nothing to
        ' cgExplainTmp.
        Select Case currentCGData.WhichCg
            Case 1, 2, 3, 4, 7
                CG0(cgExplainTmp, currentCGData)
            Case 9, 10
                CG1(cgExplainTmp, currentCGData)
            Case 8
                CG2(cgExplainTmp, currentCGData)
            Case 5, 6
                CG3(cgExplainTmp, currentCGData)
            Case 11
                CG4(cgExplainTmp, currentCGData)
            Case 12
                CG5(cgExplainTmp, currentCGData)
            Case 13
                CG6(cgExplainTmp, currentCGData)
            Case 14
                CG7(cgExplainTmp, currentCGData)
            Case 15
                CG8(cgExplainTmp, currentCGData)
            Case 16
                CG9(cgExplainTmp, currentCGData)
            Case 17
                CG10(cgExplainTmp, currentCGData)
            Case 18
                CG11(cgExplainTmp, currentCGData)
        End Select
    End Sub

#End Region


#Region "Output Formatted"


    ''' <summary>
    ''' Needs a grid already filled by FormatCGDATA. It fills the template placeholders and returns
    ''' HTML, or plain text when plainTxt is set.
    ''' </summary>
    Public Function CG_Generate(ByVal plainTxt As Boolean, ByRef currentCGData As CGData) As String
        Dim cgExplainTmp As String
        ' A zero WhichCg (no row chosen) defaults to the present indicative.
        If currentCGData.WhichCg = Nothing Then
            currentCGData.WhichCg = 1
        End If

        Dim CgHtmlTxt As String
        ' The plain-text template carries the same placeholders as the HTML one, except @HEADTEXT.
        If plainTxt Then
            CgHtmlTxt = "@CGTYPE<BR>@MAINCG<BR><BR>@GROUP<BR>@UTILISATION<BR>@CGTIPS"
        Else
            CgHtmlTxt = CgHTMLTemple.Replace("@HEADTEXT", currentCGData.cgStructure(0, 0))
        End If

        CGWriteCaraTxt(CgHtmlTxt, currentCGData)

        ' The all-tenses view builds its own template, so the @GROUP and @UTILISATION work above
        ' is redone there.
        If currentCGData.WhichCg = 99 Then
            Return CG_GenerateAll(plainTxt, currentCGData)
        End If

        CG_GenerateBody(currentCGData, cgExplainTmp)

        ' Called after the body so the stem line follows the listed forms.
        AppendSuffix(currentCGData.WhichCg, cgExplainTmp, currentCGData)


        Dim cgCategory As Integer = GetCgListIdx(currentCGData.WhichCg)
        ' For example, WhichCg 11 maps to position 1, giving the passé composé entry's text
        ' followed by mCgToolTip(1).
        Dim cgCategoryStr As String = CGCategoryList(cgCategory).ToString & " " & CgToolTip(cgCategory)
        CgHtmlTxt = CgHtmlTxt.Replace("@MAINCG", cgExplainTmp) _
        .Replace("@CGTYPE", cgCategoryStr)

        ' Plain output turns <BR> into line breaks and tabs into spaces, and drops the hint block.
        If plainTxt Then
            Return CgHtmlTxt.Replace("<BR>", vbCrLf).Replace(vbTab, " ").Replace("@CGTIPS", "")
        Else
            ' Column 8 of row 0 is a 1-based hint line number: "3" reads _cgCara(2). CInt throws
            ' if the column is not numeric.
            Dim idx As Integer = CInt(currentCGData.cgStructure(0, 8)) - 1
            Dim cgPlus As String = cgCaraArray(idx, currentCGData.WhichCg)
            CgHtmlTxt = CgHtmlTxt.Replace("@CGTIPS", cgPlus)
            Return CgHtmlTxt
        End If

    End Function

    Public Function CG_GenerateAll(ByVal plainTxt As Boolean, ByRef currentCGData As CGData) As String
        Dim cgExplainTmp As String
        Dim CgHtmlTxt As String
        If plainTxt Then
            CgHtmlTxt = "@GROUP<BR>@MAINCG<BR><BR>@CGTIPS"
        Else
            CgHtmlTxt = CgHTMLTemple.Replace("@HEADTEXT", currentCGData.cgStructure(0, 0))
        End If

        CGWriteCaraTxt(CgHtmlTxt, currentCGData)

        Dim i As Integer
        ' Covers positions 0–17 only; position 18 is the all-tenses entry itself.
        For i = 0 To 17
            ' GetWhichCg supplies the row code that CG_GenerateBody switches on, so each tense is
            ' rendered as if it were selected alone. AppendSuffix is not called here, so no stem
            ' lines appear.
            currentCGData.WhichCg = CGCategoryList(i).GetWhichCg
            cgExplainTmp &= "<i>" & CGCategoryList(i).ToString & ": </i><br />"
            CG_GenerateBody(currentCGData, cgExplainTmp)
            cgExplainTmp &= "<br /><br />"
        Next

        ' Setting 99 makes cgCaraArray map to position 18 and omit the tense note. It also leaves
        ' the caller's CGData on the all-tenses view.
        currentCGData.WhichCg = 99

        ' Replacing with Nothing removes the @CGTYPE placeholder, since this view has no single
        ' tense label.
        CgHtmlTxt = CgHtmlTxt.Replace("@MAINCG", cgExplainTmp).Replace("@CGTYPE", Nothing)

        If plainTxt Then
            ' The category headings use lower-case <br /> and <i>, so plain output strips those
            ' too, along with bold tags.
            Return CgHtmlTxt.Replace("<BR>", vbCrLf).Replace("<br />", vbCrLf).Replace(vbTab, " ").Replace("<B>", "").Replace("</B>", "").Replace("<b>", "").Replace("</b>", "").Replace("<i>", "").Replace("</i>", "").Replace("@CGTIPS", "")
        Else
            Return CgHtmlTxt.Replace("@CGTIPS", cgCaraArray(Integer.Parse(currentCGData.cgStructure(0, 8)) - 1, currentCGData.WhichCg))
        End If

    End Function

#End Region

    ''' <summary>
    ''' Returns Nothing when no original form is set. Otherwise it returns the upper-cased form
    ''' followed by the current tense's persons as tag-free text.
    ''' </summary>
    Public Function CG_GenerateSpeak(ByVal currentCGData As CGData) As String
        If currentCGData.CurrentCGOriginalForm = Nothing Then Return Nothing
        Dim cgBody As String = "  " & currentCGData.CurrentCGOriginalForm.ToUpper & " ?. "
        CG_GenerateBody(currentCGData, cgBody)
        ' Each line break becomes a "?" before FilteHTML strips the remaining markup.
        cgBody = cgBody.Replace("<BR>", "?")
        cgBody = DicData.FilteHTML(cgBody, True)
        Return cgBody
    End Function

#Region "Garbage Collection"
    ''' <summary>
    ''' Closes the database and drops the reference. After this, every member that reads records
    ''' (FindCG, GetCGIdx, GetCGOrgLine, and cgCaraArray on first load) can no longer work.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Database.Dispose()
        Database = Nothing
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
End Namespace
#End If
