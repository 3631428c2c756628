' Defines the in-memory shapes for reading and writing the binary dictionary format. These are a
' header record for offsets, chunking and format version, fixed-length index records for words and
' resources, and result holders for local, online, conjugation and word-list lookups. DBIndex and
' IntellisenseDicIndex find their on-disk record length by writing default field values through a
' BinaryWriter and measuring the stream, so that length follows whatever fields are written.
' DicData pulls tagged sections out of an explanation string by position, falls back through
' several sections to build a short summary, and FilteHTML turns the remaining markup into plain
' text. Accent-free keys and word ordering come from IndexOprt helpers.
Namespace FrDataBase
''' <summary>
''' 二进制词典格式中，INDEX和DATA等结构的常量定义
''' 
''' </summary>
''' <remarks></remarks>
Public Class DBHeader

    Public Const MAGIC_BYTE1 As Byte = &H56
    Public Const MAGIC_BYTE2 As Byte = &H11
    ''' <summary>
    ''' 保留 FR_MANAGER_DDB_VERION 4112
    ''' </summary>
    ''' <remarks></remarks>
    Public Const Resvered_MAGIC_BYTE1 As Byte = &H34
    ''' <summary>
    ''' 保留 FR_MAGIC_BYTE_RESVERED_B2
    ''' </summary>
    ''' <remarks> </remarks>
    Public Const Resvered_MAGIC_BYTE2 As Byte = &HC
    ''' <summary>
    ''' DICT_ENC_HEADER_LENGTH
    ''' </summary>
    ''' <remarks></remarks>
    Public DICT_ENC_HEADER_LENGTH As Integer
    ''' <summary>
    ''' 字典头长度(sizeof(DICT_HEADER);
    ''' </summary>
    ''' <remarks></remarks>
    Public DICT_HEADER_LENGTH As Integer
    Public Const ResveredBytes As Integer = 1018 '带有兼容性的保留字节数
    ''' <summary>
    ''' 词典来源属性
    ''' </summary>
    ''' <remarks></remarks>
    Public DICT_CARA As DBEnums.DIC_CARAS
    Public DICT_ID As Integer
    Public DICT_DESCREPTION_LENGTH As Integer
    Public DICT_DESCREPTION As String

    ''' <summary>
    ''' 词典版本
    ''' </summary>
    ''' <remarks></remarks>
    Public DICT_VERSION As UInt32
    ''' <summary>
    ''' 2006/01/08 文件格式版本号，
    ''' 字典格式兼容性主要是通过此项来保证，包括软件与字典之间，以及不同版本字典之前的兼容
    ''' 该版本号初始为0，对于格式上不兼容的情况，在LATEST_FORMAT_VERSION中添加标示，每次升级版本号加1.
    ''' [2012-11-10] 字典格式升级到3，增加IDX排序的二级索引
    ''' </summary>
    ''' <remarks></remarks>
    Public DICT_FORMAT_VERSION As UInt32

    ''' <summary>
    ''' 文件格式的最新格式版本，升级时，需要将版本加1，目前的版本号的修改记录如下：<br />
    ''' 0 -- 该版本号的字典在语句等文本前保留了一个字节的长度信息，以及"麻烦"和
    ''' 后面带有"&lt;" 的单词的意思里包含的"&lt;"没有替换成"_-"<br />
    ''' 
    ''' </summary>
    ''' <remarks></remarks>
    Public Const LATEST_FORMAT_VERSION As UInt32 = 3
    ''' <summary>
    '''  DICTYPES
    ''' </summary>
    ''' <remarks></remarks>
    Public DICT_TYPE As DBEnums.DICTYPES
    ''' <summary>
    '''  enum_TALNOVIA_PRODUCTS，标示该字典由哪个软件生成的
    ''' </summary>
    ''' <remarks></remarks>
    Public PRODUCT_ID As DBEnums.TalnoViaProducts
    '/* IDX文件头中的部分描述 */
    ''' <summary>
    ''' IDX/EXP文件数据的块数
    ''' </summary>
    ''' <remarks></remarks>
    Public DATA_CHUNK_COUNT As Integer
    ''' <summary>
    ''' 最后一个块的大小，该大小可能小于或等于 DATA_CHUNK_SIZE.
    ''' <br />只有所有数据块的大小均为 DATA_CHUNK_SIZE时，本字段才有效
    ''' </summary>
    ''' <remarks></remarks>
    Public DATA_LASTCHUNK_LENGTH As Integer


    ''' <summary>
    ''' Offsets are Long so positions past the Int32 range fit, while lengths and counts stay
    ''' Integer.
    ''' </summary>
    Public INDEX_MAIN_OFFSET As Long
    Public INDEX_WORDBUF_OFFSET As Long
    Public INDEX_WORDBUF_LENGTH As Integer
    Public RECORD_COUNT As Integer
    Public INDEX_MAIN_iLENGTH As Integer
    Public INDEX_SECOND_OFFSET As Long
    ''' <summary>
    ''' Declared without bounds, so the array is Nothing until a reader or writer assigns it.
    ''' </summary>
    Public DATA_CHUNK_OFFSET() As Long
    Public DICT_Initialized As Boolean

    ''' <summary>
    ''' An instance field rather than a Const, so each header can carry its own chunk size; the
    ''' default is 16384 bytes.
    ''' </summary>
    Public DATA_CHUNK_SIZE As Integer = 1024 * 16 '16K

    Public XML_META As String

    ''' <summary>
    ''' 资源文件是否压缩
    ''' </summary>
    ''' <remarks></remarks>
    Public RES_COMPRESSED As Boolean
    ''' <summary>
    '''  资源文件的数量
    ''' </summary>
    ''' <remarks></remarks>
    Public RES_COUNT As Integer
    ''' <summary>
    '''  资源索引区域在资源文件中的偏移量
    ''' </summary>
    ''' <remarks></remarks>
    Public RES_INDEX_OFFSET As Long
    ''' <summary>
    '''  资源数据区域在资源文件中的偏移量
    ''' </summary>
    ''' <remarks></remarks>
    Public RES_DATA_OFFSET As Long

    Public RES_TEMP_ROOT As String

End Class

''' <summary>
''' Holds, for each of the two online requests (word list and explanation), a request method and a
''' URL; HEAD_VERSION starts at 0.
''' </summary>
Public Class OnlineDicHeader
    Public HEAD_VERSION As Integer = 0
    Public METHOD_GetWordList As DBEnums.OnlineDicGetMethods
    Public METHOD_GetExp As DBEnums.OnlineDicGetMethods
    Public URL_GETWordList As String
    Public URL_GETExp As String

End Class
''' <summary>
''' ResIndex只有在编译生成的时候才使用，运行使用并不加载此数据
''' 不过内存的消耗要小得多，因为此处就不需要遍历所有的单词，只是读取一遍资源索引即可
''' </summary>
''' <remarks></remarks>
Public Class ResIndex

    Public ResName As String
    Public NameStartPos As Long
    Public NameLength As Integer
    Public DataStartPos As Long
    Public DataLength As Integer

    ''' <summary>
    ''' 24 is the byte size of the four numeric fields written as Long, Integer, Long, Integer
    ''' (8+4+8+4); ResName is not part of that count.
    ''' </summary>
    Public Const iIndexLength As Integer = 24
End Class


''' <summary>
''' Marked Serializable so whole index lists can go through binary serialization; Tag is excluded
''' below.
''' </summary>
<Serializable()> _
Public Class DBIndex

    Public Word As String
    Public RecordId As Integer
    ''' <summary>
    ''' Idx.DataFile 的偏移地址
    ''' </summary>
    ''' <remarks></remarks>
    Public IdxBufStartPos As UInt32
    Public IdxBufEndPos As UInt32
    ''' <summary>
    ''' Exp数据在Exp.DataFile中的位置
    ''' </summary>
    ''' <remarks></remarks>
    Public DataStartPos As Long
    Public DataLength As Integer

    Public LazyLoad As Boolean
    Public RecordType As DBEnums.RecordItem_TYPE = DBEnums.RecordItem_TYPE.DIC_Item


    ''' <summary>
    ''' NonSerialized keeps an arbitrary attached object from taking part in serialization; after
    ''' deserializing, Tag is Nothing.
    ''' </summary>
    <NonSerialized()> _
    Public Tag As Object
    ''' <summary>
    ''' -999 is the same sentinel DicInfo uses for a library ID that has not been set.
    ''' </summary>
    Public LibID As Integer = -999 'ID相同的恰巧是相同的库，这在Idx的cache中会出现
    Public ReadOnly Property IdxBufLength() As Integer
        Get
            ' Both positions are UInt32, so End must not be below Start or the unsigned
            ' subtraction overflows; for example, 100 and 340 give 240.
            Return IdxBufEndPos - IdxBufStartPos

        End Get
    End Property
    Public ReadOnly Property DataEndPos() As Long
        Get
            ' Exclusive end: a record at 1000 with length 50 ends at 1050, the first byte after
            ' it.
            Return DataLength + DataStartPos
        End Get
    End Property
    Public ReadOnly Property IsCg() As Boolean
        Get
            ' The numeric value of RecordType serves as both flag and variant number: any value of
            ' 0 or more counts as a conjugation variant.
            Return CInt(RecordType) > -1
        End Get
    End Property
    Public ReadOnly Property WhichCg() As Integer
        Get
            ' Returns the same number IsCg tests, so callers get the variant index directly, or -1
            ' for ordinary items.
            If CInt(RecordType) > -1 Then
                Return CInt(RecordType)
            Else
                Return -1
            End If
        End Get
    End Property
    Public ReadOnly Property Idx() As String
        Get
            Return IndexOprt.RemoveAccentForIdx(Me.Word)
        End Get
    End Property
    Public ReadOnly Property UniqueKey() As String
        Get
            ' Word must be set, or ToLower throws; for example, "Smart" with RecordType value 2
            ' gives "smart@cg2", and a plain item gives "smart".
            Dim s As String = Me.Word.ToLower
            If IsCg Then s &= "@cg" & WhichCg.ToString
            Return s
        End Get
    End Property
    ''' <summary>
    ''' Idx文件中，每个索引的长度
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property iIndexLength() As Integer
        Get
            ' The length is measured, not hard-coded: a default UInt32 (4), Long (8) and Integer
            ' (4) give 16 bytes. Word, RecordId and the other fields are not counted.
            Dim di As DBIndex = New DBIndex
            Dim ms As New IO.MemoryStream
            Dim bw As New IO.BinaryWriter(ms)
            With bw
                .Write(di.IdxBufStartPos)
                .Write(di.DataStartPos)
                .Write(di.DataLength)
            End With
            Dim l As Integer
            l = ms.Position
            ' Position is read before Close, because closing the writer also closes the
            ' MemoryStream underneath.
            bw.Close()
            Return l
        End Get
    End Property

    Public Sub New()

    End Sub
    Public Sub New(ByVal _ItemType As DBEnums.RecordItem_TYPE, Optional ByVal Word As String = Nothing)
        Me.RecordType = _ItemType
        ' Word is assigned only when supplied, so the one-argument form leaves it Nothing.
        If Not Word Is Nothing Then
            Me.Word = Word
        End If
    End Sub
    ''' <summary>
    ''' Copies every field one by one; Word and Tag are reference assignments, so clone and original
    ''' point at the same Tag object.
    ''' </summary>
    Public Function GetClone() As DBIndex
        Dim nDBIndex As New DBIndex
        nDBIndex.DataLength = DataLength
        nDBIndex.DataStartPos = DataStartPos
        nDBIndex.IdxBufEndPos = IdxBufEndPos
        nDBIndex.IdxBufStartPos = IdxBufStartPos
        nDBIndex.LibID = LibID
        nDBIndex.LazyLoad = LazyLoad
        nDBIndex.RecordId = RecordId
        nDBIndex.RecordType = RecordType
        nDBIndex.Tag = Tag
        nDBIndex.Word = Word

        Return nDBIndex
    End Function

    Public Class DbIdxWordIComparable
        Implements IComparer(Of DBIndex)

        Public Function Compare(ByVal x As DBIndex, ByVal y As DBIndex) As Integer _
            Implements IComparer(Of DBIndex).Compare
            ' Order depends only on IndexOprt.MyCompare of the two words; record type, LibID and
            ' positions play no part.
            Return IndexOprt.MyCompare(x.Word, y.Word)
        End Function
    End Class
End Class

Public Class OnlineDicData


    Public Word As String
    Public DivIDName As String
    Public SectionName As String
    Public LibID As Integer
    Public Uuid As String
    Public HasExplain As Boolean = False
    Public Explain As String
    Public Script As String

    Public isMouseWnd As Boolean
    Public isFullPage As Boolean
    Public Sub New(ByVal _LibID As Integer, ByVal _SectionName As String, ByVal _word As String, ByVal _isMouseWnd As Boolean)
        Word = _word

        ' The Uuid is built from the current millisecond (0–999) plus the library ID; for example,
        ' 437 ms with LibID 5 gives "o442".
        Uuid = "o" & (Now.Millisecond + _LibID).ToString
        LibID = _LibID
        SectionName = _SectionName
        ' HasExplain starts False and Explain, Script and isFullPage are left at their defaults;
        ' they are filled after construction.
        isMouseWnd = _isMouseWnd
    End Sub

End Class
Public Class DicData
    Public ReadOnly Property Idx() As String
        Get
            Return IndexOprt.RemoveAccentForIdx(Me.Word)
        End Get
    End Property
    Public Word As String
    Public Exp As String
    Public Tag As Object

    Public ReadOnly Property ExpPhonitic() As String
        Get
            Dim ui As Integer
            ' InStr is 1-based and returns 0 when the tag is absent, so adding the tag length
            ' minus one ("<phon>" is 6) gives the zero-based start of the content.
            ui = InStr(Exp, "<phon>") + 5
            Try
                If ui > 5 Then
                    ' With "<phon>ab</phon>", ui is 6 and the closing tag is at 9, so the length
                    ' is 9-6-1=2 and the result is "ab" after the fixed label. A missing closing
                    ' tag gives a negative length, which the Catch turns into Nothing.
                    Return ("音标：" + Exp.Substring(ui, InStr(Exp, "</phon>") - ui - 1))
                Else
                    Return (Nothing)
                End If

            Catch ex As Exception
                Return (Nothing)
            End Try
        End Get
    End Property
    Public ReadOnly Property ExpFC() As String
        Get
            Dim ui As Integer
            ' Same arithmetic as ExpPhonitic with a 4-character tag, so the offset is 3 and ui>3
            ' means the tag was found.
            ui = InStr(Exp, "<FC>") + 3
            Try
                If ui > 3 Then
                    Return (Exp.Substring(ui, InStr(Exp, "</FC>") - ui - 1))
                Else
                    Return (Nothing)
                End If
            Catch ex As Exception
                Return (Nothing)
            End Try
        End Get

    End Property
    ''' <summary>
    ''' Top opens a div, an ordered list and the first item; LineSeprator closes a span and item and
    ''' opens the next; Bottom closes everything and adds a fixed notice paragraph.
    ''' </summary>
    Public Const HtmlTemple_LJ_Bottom As String = "</span></li></ol><p class=""txtDisabled"">声明：以上例句根据互联网资源自动生成，未经过人工审核，其表达内容亦不代表本软件的观点；若发现问题，欢迎向我们指正。</p></div>"
    Public Const HtmlTemple_LJ_Top As String = "<div id=""lj_div"" class=""sentence""><ol><li>"
    Public Const HtmlTemple_LJ_ExpSeprator As String = "<br><span class=""exp"">"
    Public Const HtmlTemple_LJ_LineSeprator As String = "</span></li><li>"

    Public ReadOnly Property ExpFF() As String
        Get
            Dim ui As Integer
            ui = InStr(Exp, "<FF>") + 3
            Try
                If ui > 3 Then
                    Return (Exp.Substring(ui, InStr(Exp, "</FF>") - ui - 1))
                Else
                    Return (Nothing)
                End If
            Catch ex As Exception
                Return (Nothing)
            End Try
        End Get

    End Property
    Public ReadOnly Property ExpFE() As String
        Get
            Dim ui As Integer

            ui = InStr(Exp, "<FE>") + 3
            Try
                If ui > 3 Then
                    Return (Exp.Substring(ui, InStr(Exp, "</FE>") - ui - 1))
                Else
                    Return (Nothing)
                End If
            Catch ex As Exception
                Return (Nothing)
            End Try
        End Get

    End Property
    Public ReadOnly Property ExpLJ() As String
        Get
            Dim ui As Integer

            ui = InStr(Exp, "<LJ>") + 3
            Try
                If ui > 3 Then

                    Dim s As String = (Exp.Substring(ui, InStr(Exp, "</LJ>") - ui - 1))
                    ' Inside the LJ section, "²" separates example lines and "@" separates a
                    ' sentence from its explanation. For example, "A@a²B@b" becomes two list
                    ' items, each with an exp span.
                    s = s.Replace("²", HtmlTemple_LJ_LineSeprator).Replace("@", HtmlTemple_LJ_ExpSeprator)

                    Return (HtmlTemple_LJ_Top + s + HtmlTemple_LJ_Bottom)
                Else
                    Return (Nothing)
                End If
            Catch ex As Exception
                Return (Nothing)
            End Try

        End Get
    End Property
    Public ReadOnly Property ExpSyn() As String
        Get
            Dim ui As Integer
            ' "<SYN>" is 5 characters, hence the offset 4.
            ui = InStr(Exp, "<SYN>") + 4
            Try
                If ui > 4 Then
                    Return (Exp.Substring(ui, InStr(Exp, "</SYN>") - ui - 1))
                Else
                    Return (Nothing)
                End If
            Catch ex As Exception
                Return (Nothing)
            End Try

        End Get

    End Property
    Public ReadOnly Property ExpSpec() As String
        Get
            Dim ui As Integer
            ' "<SPEC>" is 6 characters, hence the offset 5.
            ui = InStr(Exp, "<SPEC>") + 5
            Try
                If ui > 5 Then
                    Dim s As String

                    s = (Exp.Substring(ui, InStr(Exp, "</SPEC>") - ui - 1))
                    Return s
                Else
                    Return (Nothing)
                End If
            Catch ex As Exception
                Return (Nothing)
            End Try

        End Get

    End Property
    Public Shared Function GetSubStringByTag(ByVal startTag As String, ByVal endTag As String, ByVal s As String) As String
        Dim i, j As Integer
        ' IndexOf is zero-based, so a missing start tag leaves j at startTag.Length-1, which fails
        ' the j >= startTag.Length test.
        j = s.IndexOf(startTag) + startTag.Length
        i = s.IndexOf(endTag)
        ' With "<a>xy</a>", j=3 and i=5, giving "xy". Empty content (i equal to j) returns
        ' Nothing, not "". The end tag is the first one anywhere in s.
        If i > j AndAlso j >= startTag.Length Then
            Return s.Substring(j, i - j)
        End If
        Return Nothing
    End Function

    Public Shared Function RemoveSubByTag(ByVal startTag As String, ByVal endTag As String, ByVal s As String) As String
        Dim i, j As Integer
        j = s.IndexOf(startTag)
        ' Removes from the start tag through the end of the end tag; for "x<a>y</a>z", j=1 and
        ' i=9, so Remove(1,8) leaves "xz".
        i = s.IndexOf(endTag) + endTag.Length
        If i > j AndAlso j >= 0 Then
            Return s.Remove(j, i - j)
        End If
        Return s
    End Function
    ''' <summary>
    ''' Default property: the summary tries FC first, then SPEC, FF, FE and finally the whole Exp.
    ''' It then strips cara and syno spans and all markup, and shortens the text. Any exception
    ''' returns the text reached so far.
    ''' </summary>
    Default Public ReadOnly Property ExpSimplify(ByVal isCut As Boolean, Optional ByVal len As Integer = 95) As String
        Get
            Dim sResult As String = ExpFC
            Try
                ' VB string comparison treats Nothing as equal to "", so a missing section falls
                ' through to the next candidate.
                If sResult <> "" Then
                    Dim i, j, k, l As Integer
                    j = sResult.IndexOf("<span style=""color:white"">")
                    i = sResult.IndexOf("</span>", j + 1)
                    If j > 0 Then
                        ' 7 is the length of "</span>"; the white span is removed only when found
                        ' after index 0.
                        sResult = sResult.Remove(j, i - j + 7)
                    End If
                    j = sResult.IndexOf("exp>")
                    i = sResult.IndexOf("</span>", j + 1)
                    If j > 0 AndAlso i > j Then
                        ' 4 is the length of "exp>"; the text between it and the next "</span>"
                        ' becomes the summary.
                        sResult = sResult.Substring(j + 4, i - j - 4)
                    End If
                End If
                If sResult = "" Then
                    sResult = ExpSpec
                    If sResult <> "" AndAlso sResult.Length > 10 Then
                        For k As Integer = 0 To sResult.Length - 1
                            ' Asc gives negative values for double-byte characters in the system
                            ' ANSI code page, so everything before the first such character is
                            ' dropped.
                            If Asc(sResult.Substring(k, 1)) < 0 Then
                                sResult = sResult.Substring(k)
                                Exit For
                            End If
                        Next
                    End If
                End If
                If sResult = "" Then sResult = ExpFF
                If sResult = "" Then sResult = ExpFE
                If sResult = "" Then sResult = Exp
                sResult = IndexOprt.RemoveSubStr(sResult, "<span class=cara>", "</span>", 0)
                sResult = IndexOprt.RemoveSubStr(sResult, "<span class=syno>", "</span>", 0)
                ' FilteHTML takes its argument ByRef, so sResult is also updated in place.
                sResult = DicData.FilteHTML(sResult, False)
                ' With len 95, a 100-character result is kept whole (not over 100), while 101
                ' characters become 95 plus "..." (98 in all).
                If sResult.Length > len + 5 AndAlso isCut Then
                    sResult = sResult.Substring(0, len)
                    sResult = sResult + "..."
                End If
                Return sResult
            Catch ex As Exception
                Return sResult
            End Try
        End Get
    End Property

    ''' <summary>
    ''' ByRef means the caller's variable is also rewritten; a Nothing input returns "" and leaves
    ''' the variable Nothing.
    ''' </summary>
    Public Shared Function FilteHTML(ByRef str As String, ByVal onlyTag As Boolean) As String
        If str Is Nothing Then
            Return ""
        End If
        If Not onlyTag Then
            ' Existing line breaks are dropped first unless onlyTag is set, so only breaks derived
            ' from markup remain; for example, "a<br>b</td>" ends as "a", CRLF, "b", CRLF.
            str = str.Replace(vbCrLf, Nothing)
        End If
        str = str.Replace("&nbsp;", " ").Replace("<BR>", vbCrLf).Replace("<br />", vbCrLf)
        str = str.Replace("</TD>", vbCrLf).Replace("</TR>", vbCrLf)
        str = str.Replace("<br>", vbCrLf)
        str = str.Replace("</td>", vbCrLf).Replace("</tr>", vbCrLf)
        Dim r As System.Text.RegularExpressions.Regex _
            = New System.Text.RegularExpressions.Regex("<[^>]*>", System.Text.RegularExpressions.RegexOptions.None)
        ' After the known break tags become CRLF, the regex removes every remaining tag, and
        ' TrimEnd drops trailing '>' characters left over.
        str = r.Replace(str, "")
        Return str.TrimEnd(">"c)
    End Function


End Class
''' <summary>
''' cg-->con&lt;jg&gt;gratulation//gz,4,5,
''' </summary>
''' <remarks></remarks>
Public Class CGData
    Public WhichCg As Integer
    Public Word As String
    Public ReadOnly Property Idx() As String
        Get
            Return IndexOprt.RemoveAccentForIdx(Me.Word)
        End Get
    End Property
    ''' <summary>
    ''' 字典根据索引内容构造的CG数据结构  cgStructure (10, 8) <br />
    ''' 0.表单原型 原型e.g: &lt;smart&gt; ---- 对于gre cg来说，此处冗余存储  cgStructure(0,0) = cg.word<br />
    ''' 1.表单动词 e.g: &lt;smartened&gt;<br />
    ''' 2.表单名词 e.g: &lt;smartened&gt;<br />
    ''' 3.表单副形 e.g: &lt;smartly&gt;在comparative
    ''' 4.表单形容 e.g: &lt;smarter&gt; 在最高级的时候<br />
    ''' 5.表单价格 e.g: &lt;smartest&gt;<br />
    ''' 6.表单集合 ** 集合名称? 在单词语法区域可见<br />
    ''' 7.?<br />
    ''' 10.音标 无用的 不需要的
    ''' </summary>
    ''' <remarks></remarks>
    Public cgStructure(10, 8) As String
    ''' <summary>
    ''' 获取当前cg的原始单词形式，如 形容词最高极 那么
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property CurrentCGOriginalForm() As String
        Get
            ' VB array bounds are inclusive, so cgStructure has 11 by 9 slots; slot (0,0) is
            ' Nothing until filled.
            Return cgStructure(0, 0)
        End Get
    End Property
End Class

Public Class IntellisenseDicIndex
    Public Word As String
    Public RecordId As Integer

    Public IdxBufStartPos As Integer
    Public IdxBufLength As Integer
    ''' <summary>
    ''' 这个字典考试的单词，如CET4要计数，到时候获取的时候按这个顺序，是可以随机或者按rate排列的，目前是按照
    ''' 序号的
    ''' </summary>
    ''' <remarks></remarks>
    Public Rate As Integer

    Public ReadOnly Property Idx() As String
        Get
            Return IndexOprt.RemoveAccentForIdx(Me.Word)
        End Get
    End Property

    ''' <summary>
    ''' Idx文件中，每个索引的长度
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property iIndexLength() As Integer
        Get
            ' Three Integers are written, so the measured record length is 12 bytes; Word and
            ' RecordId are not part of the record.
            Dim di As IntellisenseDicIndex = New IntellisenseDicIndex
            Dim ms As New IO.MemoryStream
            Dim bw As New IO.BinaryWriter(ms)
            Dim l As Integer
            With bw
                .Write(di.IdxBufStartPos)
                .Write(di.IdxBufLength)
                .Write(di.Rate)

                l = .BaseStream.Position
            End With
            l = ms.Position
            bw.Close()
            Return l
        End Get
    End Property
End Class
Public Class DicInfo
    Public DicPath As String
    ''' <summary>
    ''' 小于0表示未初始化,=0表示脱机的
    ''' </summary>
    ''' <remarks></remarks>
    Public LibID As Int32
    Public DicName As String
    Public DicDescription As String
    ''' <summary>
    ''' 是否在程序界面中可见，如果不可见，那么英文不可见，仅仅包括中文内容。
    ''' 而英文内容，仅仅允许作为依附品（如闪卡等）
    ''' 为由于'汉法->英-'等
    ''' </summary>
    ''' <remarks></remarks>
    Public IsVisible As Boolean
    Public IsOnline As Boolean
    Public DicVersion As UInt32
    Public Product_Id As Integer

    Public DicCategory As String

    ''' <summary>
    ''' Returning DicName lets list controls and string joins show the dictionary name directly.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return DicName
    End Function
    Public Sub SetDetailInfo(ByVal s As String)
        ' In VB, = Nothing is also true for "", so an empty string leaves the fields untouched as
        ' well.
        If s = Nothing Then
            Exit Sub
        End If
        Dim i As Integer
        i = s.IndexOf("@")
        ' Splits at the first "@"; a leading "@" (i=0) keeps the whole string as the name.
        ' "Name@l1@l2" gives name "Name" and a description of l1 and l2 on separate lines.
        If i > 0 Then
            Me.DicName = s.Substring(0, i)
            Me.DicDescription = s.Substring(i + 1)
            If Me.DicDescription <> Nothing Then Me.DicDescription = Me.DicDescription.Replace("@", vbCrLf)
        Else
            Me.DicName = s
        End If
    End Sub
    Public Shared Function getXMLCategory(ByVal _xml_meta As String) As String
        ' The substring check skips XML parsing when the element name does not occur at all.
        If _xml_meta Is Nothing OrElse _xml_meta.IndexOf("DicCategory") < 0 Then
            Return Nothing
        End If
        Dim xdoc As New System.Xml.XmlDocument
        ' A null resolver stops LoadXml from fetching external DTDs or entities; malformed XML
        ' still throws from LoadXml.
        xdoc.XmlResolver = Nothing
        xdoc.LoadXml(_xml_meta)
        ' Only a DicCategory element directly under the root element at this fixed path is read;
        ' any other placement returns Nothing.
        Dim node As System.Xml.XmlNode = xdoc.SelectSingleNode("/EuDic/DicCategory")
        If node IsNot Nothing Then
            Return node.InnerText
        End If
        Return Nothing
    End Function
    Public Sub New()
        IsVisible = True
        ' A negative LibID marks the entry as not yet initialised, matching the field's rule that
        ' 0 means offline.
        LibID = -999
    End Sub

    Public Function GetInfoTxt() As String
        Dim s As String
        With Me
            ' The localized format text receives name, version, category, and description followed
            ' by a new line and "UUID:" with the library ID as its four arguments.
            s = String.Format(FrResource.GetText("FrmAddDict.DicInfo"), .DicName, .DicVersion, .DicCategory, .DicDescription + vbCrLf + "UUID:" + LibID.ToString)
        End With
        Return s
    End Function

End Class

End Namespace
