''' <summary>
''' The sample main dictionary and conjugation table. The copies shipped in
''' 004_Peldatia/src/dic were written by WriteShipped.
''' </summary>
Public Class SampleData
    ''' <summary>
    ''' Keys are headwords and values are tagged entries (phon, FC, FF). The reciter tests expect
    ''' maison's explanation to be the text inside its FC tags.
    ''' </summary>
    Public Shared ReadOnly Words As New Dictionary(Of String, String) From {
        {"aimer", "<phon>ɛme</phon><FC>v.t. 爱，喜欢</FC>"},
        {"bonjour", "<FC>n.m. 你好，日安</FC>"},
        {"été", "<FC>n.m. 夏天</FC><FF>saison chaude</FF>"},
        {"finir", "<FC>v.t. 完成，结束</FC>"},
        {"livre", "<FC>n.m. 书</FC>"},
        {"maison", "<phon>mɛzɔ̃</phon><FC>n.f. 房子，住宅</FC>"},
        {"monde", "<FC>n.m. 世界；人们</FC>"},
        {"zèbre", "<FC>n.m. 斑马</FC>"}}

    ''' <summary>
    ''' Each verb is split on "#": the first segment holds the infinitive and its header fields
    ''' separated by "@", and each later segment holds one tense's or mood's forms, also separated
    ''' by "@".
    ''' </summary>
    Public Shared ReadOnly Verbs() As String = {
        "aimer@0@1@1@0@0@0000@1@1@#j'aime@aimes@aime@aimons@aimez@aiment@#j'aimais@aimais@aimait@aimions@aimiez@aimaient@#" &
        "j'aimai@aimas@aima@aimâmes@aimâtes@aimèrent@#j'aimerai@aimeras@aimera@aimerons@aimerez@aimeront@#" &
        "j'aime@aimes@aime@aimions@aimiez@aiment@#j'aimasse@aimasses@aimât@aimassions@aimassiez@aimassent@#" &
        "j'aimerais@aimerais@aimerait@aimerions@aimeriez@aimeraient@#aime@aimons@aimez@#aimant@#aimé@",
        "finir@0@1@1@0@0@0000@2@2@#finis@finis@finit@finissons@finissez@finissent@#finissais@finissais@finissait@finissions@finissiez@finissaient@#" &
        "finis@finis@finit@finîmes@finîtes@finirent@#finirai@finiras@finira@finirons@finirez@finiront@#" &
        "finisse@finisses@finisse@finissions@finissiez@finissent@#finisse@finisses@finît@finissions@finissiez@finissent@#" &
        "finirais@finirais@finirait@finirions@finiriez@finiraient@#finis@finissons@finissez@#finissant@#fini@"}

    ''' <summary>
    ''' The conjugation table: record 1 (key "") holds the tips, one per line (verb tips first, the
    ''' 16 tense tips from line 87); then one record per form, holding its verbs joined by "!".
    ''' </summary>
    Public Shared Function CgEntries(ByVal verbs As IEnumerable(Of String)) As Dictionary(Of String, String)
        ' Indexes 0 to 86 make 87 tip lines, of which only the first two are non-empty. The 16
        ' tense tips therefore start at index 87, and all lines are joined with Chr(13).
        Dim tips As New List(Of String)
        For i As Integer = 0 To 86
            tips.Add(If(i < 2, "第" & (i + 1) & "组规则动词。", ""))
        Next
        For i As Integer = 0 To 15
            tips.Add("时态提示 " & (i + 1))
        Next
        Dim entries As New Dictionary(Of String, String) From {{"", String.Join(Chr(13), tips)}}
        For Each verb As String In verbs
            ' From the first segment only its first field, the infinitive, is taken, so the header
            ' numbers never become keys. Every field of each later segment is a form.
            For Each form As String In verb.Split("#"c).SelectMany(Function(line, n) If(n = 0, line.Split("@"c).Take(1), line.Split("@"c)))
                ' Empty fields come from the trailing "@" in each verb string, as after "aimé",
                ' and are skipped.
                If form = "" Then Continue For
                ' The "j'" prefix is removed before accents, so "j'aime" is keyed "aime" and
                ' "finîmes" is keyed "finimes", the key the reciter test finds.
                Dim key As String = IndexOprt.RemoveAccentForIdx(If(form.StartsWith("j'"), form.Substring(2), form))
                ' A form shared by several verbs gets each verb once, joined by "!". A form
                ' repeated within one verb, such as "finis" (present, passé simple, imperative),
                ' stays a single copy because of the Contains check.
                If Not entries.ContainsKey(key) Then
                    entries(key) = verb
                ElseIf Not entries(key).Split("!"c).Contains(verb) Then
                    entries(key) &= "!" & verb
                End If
            Next
        Next
        Return entries
    End Function

    Public Shared Sub WriteShipped(ByVal dicFolder As String)
        DicWriter.Write(IO.Path.Combine(dicFolder, "main.dic"), 1, Words)
        DicWriter.Write(IO.Path.Combine(dicFolder, "cg.bin"), 100, CgEntries(Verbs))
    End Sub
End Class
