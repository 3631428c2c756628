''' <summary>
''' Holds one entry of a user word list: a database index pointing at a dictionary or conjugation
''' record, an optional custom explanation, rating, importance, review time, highlight data and a
''' set of category tags. Deletion is soft: the add time is stored as a negative file time, so
''' IsItemDeleted, AddDate and Delete all read or flip its sign. CategoryID comes from the last
''' explicit SetCategoryID call and otherwise falls back to the tag list, while SetCategoryTagLine
''' merges more tags from an @-separated string. WriteXMLItemLegacy and ReadXMLItemLegacy carry an
''' item to and from an XML element. Three comparer classes order CustomizeListItemSQL entries by
''' word, newest add time or rating.
''' </summary>
Public Class CustomizeListItem
    Implements IAddTimeComparable
    ''' <summary>
    ''' Shared by every instance; each constructor seeds the new item's tag list with its value at
    ''' construction time, so changing it affects only items created later.
    ''' </summary>
    Public Shared CurrentDefaultTag As Integer = 0
    Public Const STUDY_CATEGORY_DEFAULT As Integer = 0
    Public Const STUDY_CATEGORY_UNKNOWN As Integer = -1
    ''' <summary>
    ''' Stays STUDY_CATEGORY_UNKNOWN until SetCategoryID runs; while it is unknown, CategoryID falls
    ''' back to the tag list.
    ''' </summary>
    Private mOldCategoryID As Integer = STUDY_CATEGORY_UNKNOWN
    Public CategoryTag As List(Of Integer)
    Public Reserve2 As Integer
    Public Reserve3 As Integer
    Public dbidx As New FrDataBase.DBIndex
    Public CusExp As String
    Public hl As String
    ''' <summary>
    ''' HighLightStr and HighLightColor are parallel lists read together by index; they stay Nothing
    ''' unless the Boolean constructor asks for them or GetClone copies them.
    ''' </summary>
    Public HighLightStr As List(Of String)
    Public HighLightColor As List(Of String)
    Public Sub New()
        CategoryTag = New List(Of Integer)
        CategoryTag.Add(CurrentDefaultTag)
    End Sub
    ''' <summary>
    ''' Sets only the record type on the new index; the tag list starts the same way as in the
    ''' parameterless constructor.
    ''' </summary>
    Sub New(ByVal Type As FrDataBase.DBEnums.RecordItem_TYPE)
        dbidx.RecordType = Type
        CategoryTag = New List(Of Integer)
        CategoryTag.Add(CurrentDefaultTag)
    End Sub

    ''' <summary>
    ''' ReadXMLItemLegacy passes its isanno flag here, so only items built with True get lists to
    ''' hold highlight children.
    ''' </summary>
    Public Sub New(ByVal NeedHighLight As Boolean)
        CategoryTag = New List(Of Integer)
        CategoryTag.Add(CurrentDefaultTag)
        If NeedHighLight Then
            HighLightStr = New List(Of String)
            HighLightColor = New List(Of String)
        End If
    End Sub
    ''' <summary>
    ''' CategoryTag is assigned after SetCategoryID, so the clone ends up with a copy of this item's
    ''' tags and not the list SetCategoryID built.
    ''' </summary>
    Function GetClone() As CustomizeListItem
        Dim newItem As New CustomizeListItem
        newItem.dbidx = dbidx.GetClone
        ' Pins the clone's explicit category to this item's current CategoryID; for example, an
        ' item with no explicit category and tags 0 and 5 reports 5, and the clone keeps reporting
        ' 5 even if its tags change later.
        newItem.SetCategoryID(CategoryID, False)
        newItem.CusExp = CusExp
        ' Highlight lists are copied into new lists, so edits to the clone leave this item's lists
        ' untouched.
        If HighLightColor IsNot Nothing Then newItem.HighLightColor = New List(Of String)(HighLightColor)
        If HighLightStr IsNot Nothing Then newItem.HighLightStr = New List(Of String)(HighLightStr)
        newItem.Importants = Importants
        newItem.LastReviewTime = LastReviewTime
        newItem.Reserve2 = Reserve2
        newItem.Reserve3 = Reserve3
        newItem._addTime = _addTime
        newItem._rating = _rating
        newItem.hl = hl
        newItem.CategoryTag = New List(Of Integer)(CategoryTag)
        Return newItem
    End Function
    Property Word() As String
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
    ReadOnly Property UniqueKey() As String Implements IAddTimeComparable.UniqueKey
        Get
            Return dbidx.UniqueKey
        End Get
    End Property
    Private _rating As Integer
    Property Rating() As Integer
        Get
            Return _rating
        End Get
        Set(ByVal value As Integer)
            _rating = value
        End Set
    End Property
    Private _addTime As Long
    Property AddTime() As Long Implements IAddTimeComparable.AddTime
        Get
            Return _addTime
        End Get
        Set(ByVal value As Long)
            _addTime = value
        End Set
    End Property
    ''' <summary>
    ''' Text form of AddDate: four-digit year, month, day, a literal T and 24-hour time, read with
    ''' en-US culture and taken as UTC; text that fails to parse sets the current time instead of
    ''' throwing.
    ''' </summary>
    Property AddTimeP() As String
        Get
            ' AddDate comes from FromFileTimeUtc, so this text is in UTC.
            Return AddDate.ToString("yyyyMMdd'T'HHmmss")
        End Get
        Set(ByVal value As String)
            Dim culture As New System.Globalization.CultureInfo("en-US")
            Dim result As DateTime
            If DateTime.TryParseExact(value, "yyyyMMdd'T'HHmmss", culture, Globalization.DateTimeStyles.AssumeUniversal, result) Then
                AddDate = result
            Else
                AddDate = Now()
            End If
        End Set
    End Property
    ''' <summary>
    ''' Turns the same text format into a UTC file time, returning the fixed fallback value also
    ''' used by AddDate when the text fails to parse or its year is before 1990.
    ''' </summary>
    Shared Function DateFromPTime(ByVal ptime As String) As Long
        Dim culture As New System.Globalization.CultureInfo("en-US")
        Dim result As DateTime
        If DateTime.TryParseExact(ptime, "yyyyMMdd'T'HHmmss", culture, Globalization.DateTimeStyles.AssumeUniversal, result) Then
            If result.Year < 1990 Then
                Return 125911296000000000
            Else
                Return result.ToFileTimeUtc()
            End If
        Else
            Return 125911296000000000
        End If
    End Function
    Property AddDate() As DateTime
        Get
            ' A deleted item stores a negative file time, which FromFileTimeUtc rejects, so a
            ' fixed fallback value is returned in its place.
            If _addTime < 0 Then
                Return DateTime.FromFileTimeUtc(125911296000000000)
            Else
                Return DateTime.FromFileTimeUtc(_addTime)
            End If
        End Get
        Set(ByVal value As DateTime)
            _addTime = value.ToFileTimeUtc
        End Set
    End Property
    Sub Delete() Implements IAddTimeComparable.Delete
        ' Negating the current time marks the item deleted while keeping the moment of deletion as
        ' the magnitude.
        _addTime = -Now().ToFileTimeUtc
        Rating = 0
        Importants = 0
        LastReviewTime = 0
        ' Resets the explicit category to the default and makes sure the default is in the tag
        ' list; passing False keeps the negative add time that was just set.
        SetCategoryID(STUDY_CATEGORY_DEFAULT, False)
        CusExp = Nothing
        hl = Nothing
        If HighLightColor IsNot Nothing Then HighLightColor.Clear()
        If HighLightStr IsNot Nothing Then HighLightStr.Clear()
    End Sub
    Property IsItemDeleted() As Boolean Implements IAddTimeComparable.IsItemDeleted
        Get
            Return _addTime < 0
        End Get
        Set(ByVal value As Boolean)
            If value Then
                If _addTime > 0 Then _addTime = -_addTime
            Else
                If _addTime < 0 Then _addTime = -_addTime
            End If
        End Set
    End Property
    ''' <summary>
    ''' Example: tags 3 then 0 with no SetCategoryID gives 0, the last entry; after SetCategoryID(7)
    ''' the tags become 7, 3, 0 and the result is 7, taken from the explicit value.
    ''' </summary>
    ReadOnly Property CategoryID() As Integer
        Get
            If mOldCategoryID <> STUDY_CATEGORY_UNKNOWN Then
                Return mOldCategoryID
            Else
                If CategoryTag.Count > 0 Then
                    Return CategoryTag(CategoryTag.Count - 1)
                Else
                    Return CurrentDefaultTag
                End If
            End If
        End Get
    End Property
    ''' <summary>
    ''' New ids go to the front of the tag list while CategoryID's fallback reads the back, so it is
    ''' the explicit value that keeps this id as the reported category.
    ''' </summary>
    Sub SetCategoryID(ByVal value As Integer, ByVal updateAddDate As Boolean)
        mOldCategoryID = value
        If updateAddDate Then
            AddDate = Now()
        End If
        If CategoryTag.Contains(value) = False Then
            CategoryTag.Insert(0, value)
        End If
    End Sub
    ReadOnly Property CategoryTagLine() As String
        Get
            Dim tagline As String = ""
            For i As Integer = 0 To CategoryTag.Count - 1
                tagline &= "@" & CategoryTag(i).ToString
            Next
            Return tagline
        End Get
    End Property
    Sub SetCategoryTagLine(ByVal value As String, ByVal updateAddDate As Boolean)
        Dim allStrs() As String = value.Split("@"c)
        For i As Integer = 0 To allStrs.Length - 1
            Dim idNum As Integer
            If allStrs(i).Length > 0 Then
                If Integer.TryParse(allStrs(i), idNum) Then
                    If CategoryTag.Contains(idNum) = False Then
                        CategoryTag.Add(idNum)
                    End If
                End If
            End If
        Next
        If updateAddDate Then
            AddDate = Now()
        End If
    End Sub
    ''' <summary>
    ''' Picks the short explanation from one source: conjugation data when the index is a
    ''' conjugation entry, else the custom explanation, else the dictionary's simplified
    ''' explanation.
    ''' </summary>
    Function GetSimpDbExp(ByVal dicFetch As FrDataBase.DicLibsWindows, ByVal cgFetch As FrDataBase.ConjugaisonFetchPC) As String
        ' An index with no buffer start position is treated as not yet resolved and is filled by
        ' CustomizeClassLegacy.GetDbIdx before use.
        If dbidx Is Nothing OrElse dbidx.IdxBufStartPos = 0 Then
            CustomizeClassLegacy.GetDbIdx(dbidx, dicFetch, cgFetch)
        End If
        Dim SimpleStringExp As String = Nothing
        If dbidx.IsCg Then
            cgFetch.GetCGDATA(dbidx.LibID, dbidx, False)
            ' The conjugation form chosen by this item is set on the loaded data before
            ' CG_Generate builds the text from it.
            cgFetch.currentCGData.WhichCg = dbidx.WhichCg
            Dim strCategory As String = cgFetch.CGCategoryList(cgFetch.GetCgListIdx(dbidx.WhichCg)).ToString
            ' The category label goes in full-width parentheses on its own line, then the whole
            ' text is passed through FilteHTML.
            SimpleStringExp = " （" & strCategory & "） " & vbCrLf & cgFetch.CG_Generate(True, cgFetch.currentCGData)
            SimpleStringExp = FrDataBase.DicData.FilteHTML(SimpleStringExp, True)
        ElseIf CusExp <> Nothing Then
            ' Turns the stored HTML line breaks and non-breaking spaces back into plain text.
            SimpleStringExp = CusExp.Replace("<br>", vbCrLf).Replace("&nbsp;", " ")
        Else
            SimpleStringExp = dicFetch.GetExplainSimplify(dbidx)
        End If
        Return SimpleStringExp
    End Function
    Public Importants As Integer
    Public LastReviewTime As Long
    ''' <summary>
    ''' Appends one CustomizeListItem element per non-null item under thisNode; the current category
    ''' goes in Reserve1 and the full tag list in CategoryTag.
    ''' </summary>
    Public Shared Sub WriteXMLItemLegacy(ByVal doc As System.Xml.XmlDocument, ByVal thisNode As Xml.XmlNode, ByVal list As ICollection(Of CustomizeListItem))
        For Each item In list
            If item IsNot Nothing Then
                Dim newnode As Xml.XmlElement = doc.CreateElement("CustomizeListItem")
                thisNode.AppendChild(newnode)
                newnode.SetAttribute("word", item.Word)
                newnode.SetAttribute("str1", item.CusExp)
                newnode.SetAttribute("ItemType", CStr(CInt(item.dbidx.RecordType)))
                newnode.SetAttribute("Importants", CStr(item.Importants))
                newnode.SetAttribute("Rating", CStr(item.Rating))
                ' AddTime is written raw, so a deleted item keeps its negative value and reads
                ' back as deleted.
                newnode.SetAttribute("AddTime", CStr(item.AddTime))
                newnode.SetAttribute("LastReviewTime", CStr(item.LastReviewTime))
                newnode.SetAttribute("FakeRecordID", CStr(item.dbidx.RecordId))
                newnode.SetAttribute("FakeLibID", CStr(item.dbidx.LibID))
                newnode.SetAttribute("Reserve1", CStr(item.CategoryID))
                newnode.SetAttribute("Reserve2", CStr(item.Reserve2))
                newnode.SetAttribute("Reserve3", CStr(item.Reserve3))
                ' hl is written only when it is non-empty.
                If item.hl <> Nothing Then
                    newnode.SetAttribute("hl", item.hl)
                End If
                If item.HighLightColor IsNot Nothing Then
                    For i As Integer = 0 To item.HighLightColor.Count - 1
                        Dim newnode2 As Xml.XmlElement = doc.CreateElement("highlight")
                        newnode2.SetAttribute("highlightcolor", item.HighLightColor(i))
                        ' Each highlight string, paired with the color at the same index, is
                        ' stored as Base64 of its UTF-8 bytes, which ReadXMLItemLegacy decodes in
                        ' reverse.
                        newnode2.SetAttribute("highlightpos", System.Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(item.HighLightStr(i))))
                        newnode.AppendChild(newnode2)
                    Next
                End If
                newnode.SetAttribute("AddTimeP", item.AddTimeP)
                newnode.SetAttribute("CategoryTag", item.CategoryTagLine)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Attribute names are matched case-insensitively and unknown ones are ignored; the index is
    ''' marked LazyLoad.
    ''' </summary>
    Shared Function ReadXMLItemLegacy(ByVal node As Xml.XmlNode, Optional ByVal isanno As Boolean = False) As CustomizeListItem
        Dim newItem As New CustomizeListItem(isanno)
        newItem.dbidx.LazyLoad = True
        For Each Attr As Xml.XmlNode In node.Attributes
            Select Case Attr.Name.ToLower
                Case "word"
                    newItem.Word = Attr.Value
                Case "str1"
                    newItem.CusExp = Attr.Value
                Case "itemtype"
                    newItem.dbidx.RecordType = CType(System.Convert.ToInt32(Attr.Value), FrDataBase.DBEnums.RecordItem_TYPE)
                Case "importants"
                    newItem.Importants = CInt(Attr.Value)
                Case "rating"
                    newItem.Rating = CInt(Attr.Value)
                ' Used only when no AddTime has been read before it; WriteXMLItemLegacy writes
                ' AddTime first, so in its output the raw value wins over the text form.
                Case "addtimep"
                    If newItem.AddTime = 0 Then
                        newItem.AddTimeP = Attr.Value
                    End If
                Case "addtime"
                    newItem.AddTime = CLng(Attr.Value)
                Case "lastreviewtime"
                    newItem.LastReviewTime = CLng(Attr.Value)
                Case "fakerecordid"
                    newItem.dbidx.RecordId = CInt(Attr.Value)
                Case "fakelibid"
                    newItem.dbidx.LibID = CInt(Attr.Value)
                ' Makes the stored category explicit and puts it at the front of the tags, ahead
                ' of whatever categorytag merges in.
                Case "reserve1"
                    newItem.SetCategoryID(CInt(Attr.Value), False)
                Case "reserve2"
                    newItem.Reserve2 = CInt(Attr.Value)
                Case "reserve3"
                    newItem.Reserve3 = CInt(Attr.Value)
                Case "hl"
                    newItem.hl = Attr.Value
                Case "deleted"
                    ' Acts only on an AddTime already read as positive, since attributes are
                    ' handled in document order.
                    If CBool(Attr.Value) Then
                        If newItem._addTime > 0 Then newItem._addTime = -newItem._addTime
                    End If
                Case "categorytag"
                    newItem.SetCategoryTagLine(Attr.Value, False)
            End Select
        Next
        ' Every child node is read as a highlight element holding a color and a Base64 UTF-8
        ' string.
        If node.HasChildNodes Then
            Dim hlNodes As Xml.XmlNodeList = node.ChildNodes
            For Each hhl As Xml.XmlNode In hlNodes
                newItem.HighLightColor.Add(hhl.Attributes.GetNamedItem("highlightcolor").Value)
                Dim encoded As Byte() = System.Convert.FromBase64String(hhl.Attributes.GetNamedItem("highlightpos").Value)
                Dim decode As String = System.Text.Encoding.UTF8.GetString(encoded, 0, encoded.Length)
                newItem.HighLightStr.Add(decode)
            Next
        End If
        Return newItem
    End Function
End Class
Public Class ListAlphaIComparable
    Implements Collections.Generic.IComparer(Of CustomizeListItemSQL)

    Public Function Compare(ByVal x As CustomizeListItemSQL, ByVal y As CustomizeListItemSQL) As Integer Implements System.Collections.Generic.IComparer(Of CustomizeListItemSQL).Compare
        ' Orders by word using the library's MyCompare.
        Return FrDataBase.IndexOprt.MyCompare(x.Word, y.Word)
    End Function
End Class
Public Class ListDateIComparable
    Implements Collections.Generic.IComparer(Of CustomizeListItemSQL)

    Public Function Compare(ByVal x As CustomizeListItemSQL, ByVal y As CustomizeListItemSQL) As Integer Implements System.Collections.Generic.IComparer(Of CustomizeListItemSQL).Compare
        ' The arguments are swapped so that later add times sort first.
        Return y.ItemAddtime.CompareTo(x.ItemAddtime)
    End Function
End Class

Public Class ListRatingIComparable
    Implements Collections.Generic.IComparer(Of CustomizeListItemSQL)

    Public Function Compare(ByVal x As CustomizeListItemSQL, ByVal y As CustomizeListItemSQL) As Integer Implements System.Collections.Generic.IComparer(Of CustomizeListItemSQL).Compare
        ' Higher ratings sort first.
        Return y.Rating - x.Rating
    End Function
End Class
