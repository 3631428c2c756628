' Holds one entry of a customized word list: a database index (dbidx) plus the user's note,
' explanation, rating, category tags and highlight data, with sync fields from SyncItemBase. Every
' constructor seeds CategoryTag with the shared CurrentDefaultTag. CategoryTagLine turns the tag
' list into an "@"-joined string and back; the XML writer and reader both use it. GetSimpDbExp
' locates the index if needed, then takes its text from conjugation data, the user's own
' explanation or the dictionary. WriteXMLItemLegacy and ReadXMLItemLegacy move items to and from
' XML elements and carry removal as a negative AddTime.
Imports Peldatia.FrDataBase

Public Class CustomizeListItemSQL
    Inherits SyncItemBase
    Public Const STUDY_CATEGORY_DEFAULT = 0
    Public Const STUDY_CATEGORY_UNKNOWN = -1
    Public CategoryTag As List(Of Long)
    ''' <summary>
    ''' Shared by all instances, so a change affects only items constructed afterwards, including
    ''' those built by ReadXMLItemLegacy.
    ''' </summary>
    Public Shared CurrentDefaultTag As Integer = 0
    Public Note As String
    Public userExp As String
    Public HighlightLine As String
    Public LegacyHighlight As String
    ''' <summary>
    ''' Word, ToString and SyncId all read through this index, so it must not be Nothing for them.
    ''' </summary>
    Public dbidx As DBIndex

    Sub New()
        dbidx = New DBIndex()
        dbidx.LazyLoad = True
        CategoryTag = New List(Of Long)
        CategoryTag.Add(CurrentDefaultTag)
    End Sub

    Sub New(ByVal type As DBEnums.RecordItem_TYPE)
        dbidx = New DBIndex()
        dbidx.RecordType = type
        dbidx.LazyLoad = True
        CategoryTag = New List(Of Long)
        CategoryTag.Add(CurrentDefaultTag)
    End Sub

    Sub New(ByVal idx As DBIndex)
        ' Unlike the other constructors, this one leaves LazyLoad as the given index had it.
        dbidx = idx.GetClone
        CategoryTag = New List(Of Long)
        CategoryTag.Add(CurrentDefaultTag)
    End Sub

    Function GetClone() As CustomizeListItemSQL
        Dim clone As New CustomizeListItemSQL
        clone.dbidx = dbidx.GetClone()
        clone.HighlightLine = Me.HighlightLine
        clone.LegacyHighlight = Me.LegacyHighlight
        ' The List is assigned by reference, so the clone and the original share one tag list;
        ' AddCategory or the CategoryTagLine setter on either changes both.
        clone.CategoryTag = Me.CategoryTag
        clone.Rating = Me.Rating
        clone.ItemAddtime = Me.ItemAddtime
        clone.Tombstone = Me.Tombstone
        clone.LocalTimestamp = Me.LocalTimestamp
        clone.ServerTimestamp = Me.ServerTimestamp
        clone.LocalUpdate = Me.LocalUpdate
        clone.Note = Me.Note
        clone.userExp = Me.userExp
        Return clone
    End Function


    Property Word As String
        Get
            Return dbidx.Word
        End Get
        Set(ByVal value As String)
            dbidx.Word = value
        End Set
    End Property

    Overrides Function ToString() As String
        Return dbidx.Word
    End Function

    Overrides ReadOnly Property SyncId As String
        Get
            ' Lower-casing and trimming make keys that differ only in case or surrounding spaces
            ' count as the same sync item.
            Return dbidx.UniqueKey.ToLower.Trim
        End Get
    End Property

    Private m_Rating As Integer
    Property Rating() As Integer
        Get
            Return m_Rating
        End Get
        Set(ByVal value As Integer)
            m_Rating = value
        End Set
    End Property

    Property CategoryTagLine As String
        Get
            Dim tagLine = ""
            ' Tags 3 and 7 give "@3@7"; an empty list gives "".
            For i = 0 To CategoryTag.Count - 1
                tagLine &= "@" & CategoryTag(i).ToString
            Next
            Return tagLine
        End Get
        Set(ByVal value As String)

            ' Clearing first means an empty or tagless value leaves no tags at all, not even the
            ' default.
            CategoryTag.Clear()
            Dim tags = value.Split("@"c)
            Dim tag As Long
            ' "@3@x@7@3" splits into "", "3", "x", "7", "3"; empty and non-numeric pieces are
            ' skipped and the second 3 is dropped, leaving 3 and 7.
            For i = 0 To tags.Length - 1
                If tags(i).Length > 0 Then
                    tag = 0
                    If Long.TryParse(tags(i), tag) Then
                        If Not CategoryTag.Contains(tag) Then CategoryTag.Add(tag)
                    End If
                End If
            Next
        End Set
    End Property

    Sub AddCategory(ByVal catid As Long, ByVal replaceOrg As Boolean)
        ' With replaceOrg, catid becomes the only tag; otherwise it is appended unless already
        ' present.
        If replaceOrg Then CategoryTag.Clear()
        If Not CategoryTag.Contains(catid) Then CategoryTag.Add(catid)
    End Sub

    Function GetSimpDbExp(ByVal dicFetch As DicLibsWindows, ByVal cgFetch As ConjugaisonFetchPC) As String
        ' The index is resolved through CustomizeClassLegacy.GetDbIdx when it is missing or its
        ' IdxBufStartPos is 0.
        If dbidx Is Nothing OrElse dbidx.IdxBufStartPos = 0 Then
            CustomizeClassLegacy.GetDbIdx(dbidx, dicFetch, cgFetch)
        End If

        Dim ret As String = Nothing
        If dbidx Is Nothing OrElse String.IsNullOrEmpty(dbidx.Word) Then
            Return ""
        ElseIf dbidx.IsCg Then
            ' For conjugation entries the form chosen by WhichCg is generated, prefixed with its
            ' category name, then stripped of HTML; any exception along the way yields "".
            Try
                cgFetch.GetCGDATA(dbidx.LibID, dbidx, False)
                cgFetch.currentCGData.WhichCg = dbidx.WhichCg
                Dim category As String = cgFetch.CGCategoryList(cgFetch.GetCgListIdx(dbidx.WhichCg)).ToString
                ret = " （" & category & "） " & vbCrLf & cgFetch.CG_Generate(True, cgFetch.currentCGData)
                ret = DicData.FilteHTML(ret, True)
            Catch ex As Exception

                Return ""
            End Try

        ElseIf userExp <> Nothing Then
            ' The user's explanation is kept with <br> and &nbsp; markup, turned here into line
            ' breaks and spaces.
            ret = userExp.Replace("<br>", vbCrLf).Replace("&nbsp;", " ")
        Else
            ret = dicFetch.GetExplainSimplify(dbidx)
        End If
        Return ret
    End Function
    Shared Sub WriteXMLItemLegacy(ByVal doc As Xml.XmlDocument, ByVal thisNode As Xml.XmlNode, ByVal list As List(Of CustomizeListItemSQL))
        For Each itm In list
            If itm Is Nothing Then Continue For
            Dim itmEle As Xml.XmlElement = doc.CreateElement("CustomizeListItem")
            thisNode.AppendChild(itmEle)
            itmEle.SetAttribute("word", itm.Word)
            itmEle.SetAttribute("str1", itm.userExp)
            itmEle.SetAttribute("note", itm.Note)
            itmEle.SetAttribute("ItemType", itm.dbidx.RecordType)
            itmEle.SetAttribute("Rating", itm.Rating)
            ' A removed item is written with a negative time, which the import reads as removed.
            itmEle.SetAttribute("AddTime", If(itm.Tombstone, -1, 1) * itm.itemAddtime.ToFileTimeUtc())
            itmEle.SetAttribute("FakeRecordID", itm.dbidx.RecordId)
            itmEle.SetAttribute("FakeLibID", itm.dbidx.LibID)
            itmEle.SetAttribute("categorytag", itm.CategoryTagLine)
            ' The hl attribute is written only when HighlightLine is set.
            If Not itm.HighlightLine = Nothing Then
                itmEle.SetAttribute("hl", itm.HighlightLine)
            End If
            If Not String.IsNullOrEmpty(itm.LegacyHighlight) Then
                ' LegacyHighlight holds "$"-separated "pos@color" entries, and each one becomes a
                ' highlight child; "12@1$30@2" gives two children. The split limit of 2 keeps any
                ' later "@" inside the color, and every entry needs at least one "@" for hlitm(1)
                ' to exist.
                Dim hls = itm.LegacyHighlight.Split("$"c)
                For i = 0 To hls.Length - 1
                    Dim hlitm = hls(i).Split("@".ToCharArray(), 2)
                    Dim hlele As Xml.XmlElement = doc.CreateElement("highlight")
                    hlele.SetAttribute("highlightcolor", hlitm(1))
                    hlele.SetAttribute("highlightpos", hlitm(0))
                    itmEle.AppendChild(hlele)
                Next
            End If
            itmEle.SetAttribute("AddTimeP", PTimeFromDateTime(itm.itemAddtime))
            ' XML attribute names are case-sensitive, so this is a second attribute beside
            ' categorytag; the reader lower-cases both names and applies both in turn, with the
            ' same value.
            itmEle.SetAttribute("CategoryTag", itm.CategoryTagLine)
        Next
    End Sub

    ''' <summary>
    ''' With isanno, str1 is read into Note instead of userExp.
    ''' </summary>
    Shared Function ReadXMLItemLegacy(ByVal node As Xml.XmlNode, Optional ByVal isanno As Boolean = False) As CustomizeListItemSQL
        Dim newItm As New CustomizeListItemSQL
        newItm.dbidx.LazyLoad = True
        Dim attr, Hldata As String
        For Each atr As Xml.XmlNode In node.Attributes
            ' Lower-casing makes matching case-insensitive. Attributes are applied in order, so
            ' when both addtime and addtimep are present, the later one sets itemAddtime; in
            ' writer output that is AddTimeP.
            attr = atr.Name.ToLower
            Select Case attr
                Case "word"
                    newItm.Word = atr.Value()
                Case "str1"
                    If isanno Then
                        newItm.Note = atr.Value()
                    Else
                        newItm.userExp = atr.Value()
                    End If

                Case "note"
                    newItm.Note = atr.Value()
                Case "itemtype"
                    newItm.dbidx.RecordType = Convert.ToInt32(atr.Value())
                Case "rating"
                    newItm.Rating = atr.Value()
                Case "addtimep"
                    newItm.itemAddtime = DateTimeFromPTime(atr.Value)
                Case "addtime"
                    Dim tmp As Long = atr.Value
                    ' -X marks the item removed and uses X as the file time.
                    If tmp < 0 Then tmp = -tmp : newItm.Tombstone = True
                    newItm.itemAddtime = DateTime.FromFileTimeUtc(tmp)
                Case "fakerecordid"
                    newItm.dbidx.RecordId = atr.Value
                Case "fakelibid"
                    newItm.dbidx.LibID = atr.Value
                Case "reserve1"
                    ' reserve1 adds to the default tag already present, while categorytag replaces
                    ' the whole list.
                    newItm.CategoryTag.Add(CInt(atr.Value))
                Case "hl"
                    newItm.HighlightLine = atr.Value
                Case "deleted"
                    newItm.Tombstone = atr.Value

                Case "categorytag"
                    newItm.CategoryTagLine = atr.Value
            End Select
        Next
        If node.HasChildNodes Then
            Dim el As Xml.XmlNodeList = node.ChildNodes
            Dim nd As Xml.XmlNode
            Dim hlightxml As String
            For Each nd In el

                ' Every child must carry both highlightpos and highlightcolor; they are joined
                ' back into the "pos@color$pos@color" form the writer split.
                hlightxml = nd.Attributes.GetNamedItem("highlightpos").Value & "@" & nd.Attributes.GetNamedItem("highlightcolor").Value
                If Hldata <> Nothing Then Hldata &= "$"
                Hldata &= hlightxml
            Next
            newItm.LegacyHighlight = Hldata
        End If
        newItm.Update()
        ' The server timestamp is set to 24 hours after the current local time.
        newItm.ServerTimestamp = Now + New TimeSpan(24, 0, 0)
        Return newItm

    End Function

End Class
