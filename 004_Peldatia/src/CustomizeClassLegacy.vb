' Keeps four user lists in memory (custom words, annotations, the study list and reading history)
' and stores them in one binary file, Lists.bin, in the folder given by
' FrDBConstants.myUserAppDataPath. LoadLists rebuilds every collection and the study categories
' from that file. SaveLists writes them back through a temporary file, and PerformAutoSave calls
' it on every eleventh change. Each list section holds fixed-size item records followed by UTF-8
' blocks of words and texts joined by Chr(1), and a header at the start of the file records where
' each section begins. The add and remove methods work by DBIndex.UniqueKey: they revive or
' soft-delete entries rather than dropping them, and GetDbIdx resolves an index that was loaded
' lazily.
Imports System.IO
Imports System.Text
Imports Peldatia.FrDataBase
Imports System.Xml
''' <summary>
''' 保留此文件是为了兼容以前版本
''' </summary>
''' <remarks></remarks>
Public Class CustomizeClassLegacy


    ''' <summary>
    ''' Header at offset 0 of Lists.bin, read and written field by field in this order. Each of the
    ''' four sections stores the start of its item records, the record count, the start of its word
    ''' block and the byte lengths of the words and of the second text block that follows them.
    ''' </summary>
    Class ListHeader
        Public Const CONST_MAGIC_WORD1 As Integer = 0
        Public Const CONST_MAGIC_WORD2 As Integer = 3
        ''' <summary>
        ''' Format level read from the file. The reader loads categories only when it is at least 2
        ''' and study-list texts only when it is at least 3, while the writer always stores
        ''' CONST_MAGIC_WORD2.
        ''' </summary>
        Public MAGIC_WORD1 As Integer
        Public MAGIC_WORD2 As Integer
        Public Cus_StartPos As Integer
        Public Cus_Count As Integer
        Public Cus_WordsStartPos As Integer
        Public Cus_WordsLen As Integer
        Public Cus_ExpLen As Integer
        Public Anno_StartPos As Integer
        Public Anno_Count As Integer
        Public Anno_WordsStartPos As Integer
        Public Anno_WordsLen As Integer
        Public Anno_NoteLen As Integer
        Public StudyList_StartPos As Integer
        Public StudyList_Count As Integer
        Public StudyList_WordsStartPos As Integer
        Public StudyList_WordsLen As Integer
        Public StudyList_CusExpLen As Integer
        Public His_StartPos As Integer
        Public His_Count As Integer
        Public His_WordsStartPos As Integer
        Public His_WordsLen As Integer
        Public His_Str1Len As Integer
    End Class

    Public StudyList As Dictionary(Of String, CustomizeListItem)
    Public HisList As List(Of CustomizeListItem)
    Public AnnoList As Dictionary(Of String, CustomizeListItem)
    Public CusWordList As SortedList(Of String, CustomizeListItem)
    ''' <summary>
    ''' Index into HisList of the current position. AddHistory drops the entries before it, then
    ''' resets it to 0.
    ''' </summary>
    Public currentHisIdx As Integer
    Public NeedRefreshAnno As Boolean

    ''' <summary>
    ''' Counts calls to PerformAutoSave since the last save and is reset to 0 when a save happens.
    ''' </summary>
    Dim AutoSaveFlag As Integer

    ''' <summary>
    ''' Separator between words and between texts in the serialized blocks. WriteListItem appends it
    ''' after every entry, so a split yields one extra empty element at the end.
    ''' </summary>
    Public Const SplitChar = Chr(1)
    ''' <summary>
    ''' Persisted in the file header: ReadListBinHeader overwrites it and WriteListBinHeader stores
    ''' it back.
    ''' </summary>
    Public TimeLeft As Integer = 50
    ''' <summary>
    ''' SaveLists trims HisList to this many entries. New history goes in at index 0, so the first
    ''' entries kept are the newest.
    ''' </summary>
    Public Const MAX_HISTORY_REC As Integer = 200

    ''' <summary>
    ''' Stored as an Int64 in the header only when the format level is at least 2, and written back
    ''' on every save.
    ''' </summary>
    Public Resvered As Long

    Public Property Sync_LastSyncTime() As Long
        Get
            ' Falls back to the fixed default when nothing is stored. LoadLists and
            ' ImportStudyListTxt write that same default back to reset it.
            Return CLng(SystemCtrl.RegReadData_User("Software\Telnonia\Eshelper\Miscellaneous", "LastSyncTime", 125911296000000000L))
        End Get
        Set(ByVal value As Long)
            SystemCtrl.RegWriteData_User("Software\Telnonia\Eshelper\Miscellaneous", "LastSyncTime", value)
        End Set
    End Property

    Private mStudyListCategory As List(Of StudyCategoryItem)
    Public Default_Study_CatId As Integer = 0
    Public Property StudyCategory As List(Of StudyCategoryItem)
        Get
            ' Guarantees at least one category by adding one with Default_Study_CatId when the
            ' list is empty. This getter therefore changes state, and ReadListItem and
            ' WriteListBinHeader rely on it. mStudyListCategory must already exist, which
            ' LoadLists ensures.
            If mStudyListCategory.Count = 0 Then
                mStudyListCategory.Add(New StudyCategoryItem("我的生词本", Default_Study_CatId))
            End If
            Return mStudyListCategory
        End Get
        Set(ByVal value As List(Of StudyCategoryItem))
            mStudyListCategory = value
        End Set
    End Property

    ''' <summary>
    ''' Resolves an index marked LazyLoad to a real entry. Because dbidx is ByRef, the caller's
    ''' variable is replaced too. Types above Undefined go to the conjugation lookup, DIC_Item and
    ''' Phrase_Item go to the dictionary lookup, and any other type is reclassified as
    ''' CUSTOMDIC_Item. An index that is Nothing or not lazy comes back unchanged.
    ''' </summary>
    Public Shared Function GetDbIdx(ByRef dbidx As DBIndex,
                              ByVal dicFetch As DicLibsBase,
                              ByVal cgFetch As ConjugaisonFetchPC) As DBIndex

        If dbidx Is Nothing OrElse dbidx.LazyLoad = False Then Return dbidx

        If dbidx.RecordType > DBEnums.RecordItem_TYPE.Undefined Then
            'RealCG
            Dim TestIdx As DBIndex = cgFetch.GetCGIdx(dbidx.RecordId)
            ' The stored RecordId may point at a different word. If the word at that id does not
            ' match, the entry is looked up again by its word and the saved type is restored. If
            ' that lookup fails, the lazy index is returned as it was.
            If IndexOprt.MyCompare(dbidx.Word, TestIdx.Word) <> 0 Then
                Dim savedType As DBEnums.RecordItem_TYPE = dbidx.RecordType
                Dim thisIdx As DBIndex = cgFetch.FindCG(dbidx.Word)
                If thisIdx IsNot Nothing Then
                    dbidx = thisIdx
                    dbidx.RecordType = savedType
                End If
            Else
                TestIdx.RecordType = dbidx.RecordType
                ' The ids match, so the conjugation entry is used, returned as a clone carrying
                ' the original record type.
                dbidx = TestIdx.GetClone
            End If
        Else
            If dbidx.RecordType = DBEnums.RecordItem_TYPE.DIC_Item OrElse dbidx.RecordType = DBEnums.RecordItem_TYPE.Phrase_Item Then
                'SpanDict
                Dim dicIdx As DBIndex = dicFetch.GetDicIdx(dbidx.RecordId, dbidx.LibID)
                If IndexOprt.MyCompare(dicIdx.Word, dbidx.Word) <> 0 Then
                    ' The word at RecordId/LibID does not match, so the main database is searched
                    ' by word instead. dicIdx is replaced only when that search succeeds.
                    If dicFetch.MainDataBase.GetDicIdx(dbidx.Word, False, dicIdx) Then
                        dbidx = dicIdx
                    End If
                Else
                    dicIdx.RecordType = dbidx.RecordType
                    dbidx = dicIdx
                End If

            Else
                dbidx.RecordType = DBEnums.RecordItem_TYPE.CUSTOMDIC_Item
            End If
        End If

        Return dbidx
    End Function


    ''' <summary>
    ''' Every call notifies the list manager window, while a full save happens only when the counter
    ''' passes 10. Starting from 0, calls one to ten only count, and the eleventh save and reset the
    ''' counter. SendMsgToListMng also saves if that window is open.
    ''' </summary>
    Public Sub PerformAutoSave()
        AutoSaveFlag += 1

        If AutoSaveFlag > 10 Then
            AutoSaveFlag = 0
            SaveLists()
        End If

        SendMsgToListMng()

    End Sub


#Region "Loading"
    ''' <summary>
    ''' Replaces all collections with empty ones before reading, so a missing, short or unreadable
    ''' file leaves empty lists and returns False. Within each section it seeks to the word block
    ''' first and then back to the item records, because the records are written before their words.
    ''' </summary>
    Public Function LoadLists() As Boolean
        StudyList = New Dictionary(Of String, CustomizeListItem)
        HisList = New List(Of CustomizeListItem)
        AnnoList = New Dictionary(Of String, CustomizeListItem)
        CusWordList = New SortedList(Of String, CustomizeListItem)

        mStudyListCategory = New List(Of StudyCategoryItem)

        If Not File.Exists(FrDBConstants.myUserAppDataPath + "\Lists.bin") Then Return False

        Dim fr As FileStream
        Try
            fr = New FileStream(FrDBConstants.myUserAppDataPath + "\Lists.bin", FileMode.Open, FileAccess.Read)
            ' A file shorter than 10 bytes cannot hold a header and is treated as absent.
            If fr.Length < 10 Then
                fr.Close()
                Return False
            End If
            Dim br As New BinaryReader(fr)

            Dim thisHeader As New ListHeader
            ' The header has to be read before any items: it loads the categories and
            ' Default_Study_CatId that ReadListItem uses to check each item's category.
            ReadListBinHeader(thisHeader, br)
            Dim TotalWord As String
            Dim AllWords As String()
            Dim CusExp As String()
            Dim TempByte As Byte()

            If thisHeader.Cus_Count > 0 Then
                fr.Seek(thisHeader.Cus_WordsStartPos, SeekOrigin.Begin)

                ' The words and custom explanations are stored back to back, so the second read
                ' continues straight after the first without a seek.
                ReDim TempByte(thisHeader.Cus_WordsLen - 1)
                br.Read(TempByte, 0, thisHeader.Cus_WordsLen)
                TotalWord = System.Text.Encoding.UTF8.GetString(TempByte)
                AllWords = TotalWord.Split(SplitChar)

                ReDim TempByte(thisHeader.Cus_ExpLen - 1)
                br.Read(TempByte, 0, thisHeader.Cus_ExpLen)
                TotalWord = System.Text.Encoding.UTF8.GetString(TempByte)
                CusExp = TotalWord.Split(SplitChar)

                TempByte = Nothing

                fr.Seek(thisHeader.Cus_StartPos, SeekOrigin.Begin)
                For i = 0 To thisHeader.Cus_Count - 1
                    Dim cil As New CustomizeListItem
                    cil.Word = AllWords(i)
                    cil.CusExp = CusExp(i)
                    ReadListItem(cil, br)
                    Debug.Assert(cil.dbidx.RecordType = DBEnums.RecordItem_TYPE.CUSTOMDIC_Item)
                    Debug.Assert(CusWordList.ContainsKey(cil.Word) = False)
                    ' Duplicates are skipped in release builds: the first entry read for a word
                    ' wins.
                    If CusWordList.ContainsKey(cil.Word) = False Then
                        CusWordList.Add(cil.Word, cil)
                    End If
                Next
            End If

            If thisHeader.Anno_Count > 0 Then

                fr.Seek(thisHeader.Anno_WordsStartPos, SeekOrigin.Begin)

                ' Words and notes are read in one buffer and decoded as two slices at
                ' Anno_WordsLen. For example, WordsLen 6 and NoteLen 4 give bytes 0–5 as words and
                ' 6–9 as notes.
                ReDim TempByte(thisHeader.Anno_WordsLen + thisHeader.Anno_NoteLen - 1)
                br.Read(TempByte, 0, thisHeader.Anno_WordsLen + thisHeader.Anno_NoteLen)
                TotalWord = System.Text.Encoding.UTF8.GetString(TempByte, 0, thisHeader.Anno_WordsLen)
                AllWords = TotalWord.Split(SplitChar)
                TotalWord = System.Text.Encoding.UTF8.GetString(TempByte, thisHeader.Anno_WordsLen, thisHeader.Anno_NoteLen)
                CusExp = TotalWord.Split(SplitChar)
                TempByte = Nothing

                Dim highlightCount As Integer
                fr.Seek(thisHeader.Anno_StartPos, SeekOrigin.Begin)
                For i = 0 To thisHeader.Anno_Count - 1
                    Dim cil As New CustomizeListItem(True)
                    cil.Word = AllWords(i)
                    cil.CusExp = CusExp(i)
                    ReadListItem(cil, br)
                    ' Each annotation record is followed by its highlight pairs: a count, then for
                    ' each pair a length-prefixed UTF-8 colour and a length-prefixed UTF-8 string,
                    ' in the order WriteListItem uses.
                    highlightCount = br.ReadInt32
                    For thishl As Integer = 0 To highlightCount - 1
                        Dim strLen As Integer = br.ReadInt32
                        ReDim TempByte(strLen - 1)
                        br.Read(TempByte, 0, strLen)
                        cil.HighLightColor.Add(System.Text.Encoding.UTF8.GetString(TempByte))

                        strLen = br.ReadInt32
                        ReDim TempByte(strLen - 1)
                        br.Read(TempByte, 0, strLen)
                        cil.HighLightStr.Add(System.Text.Encoding.UTF8.GetString(TempByte))
                    Next

                    Dim idx As String = cil.dbidx.UniqueKey
                    Debug.Assert(AnnoList.ContainsKey(idx) = False)
                    If AnnoList.ContainsKey(idx) = False Then
                        AnnoList.Add(idx, cil)
                    End If
                Next
            End If

            If thisHeader.StudyList_Count > 0 Then
                fr.Seek(thisHeader.StudyList_WordsStartPos, SeekOrigin.Begin)

                ReDim TempByte(thisHeader.StudyList_WordsLen - 1)
                br.Read(TempByte, 0, thisHeader.StudyList_WordsLen)
                TotalWord = System.Text.Encoding.UTF8.GetString(TempByte, 0, thisHeader.StudyList_WordsLen)
                AllWords = TotalWord.Split(SplitChar)

                ' Study-list explanations exist only at format level 3 or above. The Length check
                ' at assignment guards against a block with fewer entries than the count.
                If thisHeader.MAGIC_WORD2 >= 3 Then
                    ReDim TempByte(thisHeader.StudyList_CusExpLen - 1)
                    br.Read(TempByte, 0, thisHeader.StudyList_CusExpLen)
                    TotalWord = System.Text.Encoding.UTF8.GetString(TempByte, 0, thisHeader.StudyList_CusExpLen)
                    CusExp = TotalWord.Split(SplitChar)
                End If

                TempByte = Nothing
                fr.Seek(thisHeader.StudyList_StartPos, SeekOrigin.Begin)


                For i = 0 To thisHeader.StudyList_Count - 1
                    Dim cil As New CustomizeListItem
                    cil.Word = AllWords(i)
                    If thisHeader.MAGIC_WORD2 >= 3 AndAlso CusExp.Length > i Then cil.CusExp = CusExp(i)
                    ReadListItem(cil, br)

                    ' Clamps ratings into 1..5, so a stored 0 (rating 1) stays 1 and a stored 9
                    ' (rating 10) becomes 5.
                    If cil.Rating < 1 Then cil.Rating = 1
                    If cil.Rating > 5 Then cil.Rating = 5

                    Dim idx As String = cil.dbidx.UniqueKey
                    Debug.Assert(StudyList.ContainsKey(idx) = False)
                    If StudyList.ContainsKey(idx) = False Then
                        StudyList.Add(idx, cil)
                    End If
                Next
            End If

            If thisHeader.His_Count > 0 Then

                fr.Seek(thisHeader.His_WordsStartPos, SeekOrigin.Begin)
                ReDim TempByte(thisHeader.His_WordsLen - 1)
                br.Read(TempByte, 0, thisHeader.His_WordsLen)
                TotalWord = System.Text.Encoding.UTF8.GetString(TempByte)
                AllWords = TotalWord.Split(SplitChar)
                fr.Seek(thisHeader.His_StartPos, SeekOrigin.Begin)
                For i = 0 To thisHeader.His_Count - 1
                    Dim cil As New CustomizeListItem
                    cil.Word = AllWords(i)
                    ReadListItem(cil, br)
                    HisList.Add(cil)
                Next

                TempByte = Nothing
            End If
            TotalWord = Nothing
            AllWords = Nothing
            br.Close()
            Return True
        Catch ex As Exception
            ' On any read error the broken file is copied to the desktop, replacing an earlier
            ' copy, the sync time is reset and the user is told. Errors during this recovery are
            ' swallowed, so the method still returns False.
            Try
                If fr Is Nothing = False Then fr.Close()
                Dim desktopCopy As String = Environment.GetFolderPath( _
                                                   Environment.SpecialFolder.DesktopDirectory) _
                                                   + "\PeldatiaLists.bin"

                If IO.File.Exists(desktopCopy) = True Then IO.File.Delete(desktopCopy)
                File.Copy((FrDBConstants.myUserAppDataPath + "\Lists.bin"), desktopCopy)

                Sync_LastSyncTime = 125911296000000000L
                MsgBox("序列化生词本文件时出错， 软件将重建一个新的生词本文件。原先的文件将会被复制到您的桌面，建议您将该文件发送给我们以便分析错误原因。", MsgBoxStyle.OkOnly Or MsgBoxStyle.Exclamation)
            Catch
            End Try
            Return False
        End Try
    End Function

#End Region

#Region "Save"
    ''' <summary>
    ''' Writes a placeholder header first so the sections start at the right offset, fills in
    ''' offsets and lengths while writing, then rewrites the header at offset 0. Both header writes
    ''' are the same length because the category list does not change in between. The old Lists.bin
    ''' is replaced only after the temp file is complete.
    ''' </summary>
    Public Function SaveLists() As Boolean
        Const tempfilename As String = "\Lists.bin.tmp"

        Dim thisFileStream As New System.IO.FileStream(FrDBConstants.myUserAppDataPath + tempfilename, FileMode.Create)
        Dim mFileStream As New BinaryWriter(thisFileStream)

        Dim mListHeader As New ListHeader
        Dim WordsInStr, ExpInStr As String
        WordsInStr = ""
        ExpInStr = ""

        WriteListBinHeader(mListHeader, mFileStream)

        'write words
        mListHeader.Cus_Count = CusWordList.Count
        mListHeader.Cus_StartPos = CInt(thisFileStream.Position)
        ' WriteListItem writes the item records and returns the joined words and texts through the
        ' ByRef strings, which are then written after the records.
        WriteListItem(CusWordList.Values, mFileStream, WordsInStr, ExpInStr, False)

        mListHeader.Cus_WordsStartPos = CInt(thisFileStream.Position)
        mFileStream.Write(System.Text.Encoding.UTF8.GetBytes(WordsInStr))
        mListHeader.Cus_WordsLen = CInt(thisFileStream.Position - mListHeader.Cus_WordsStartPos)
        mFileStream.Write(System.Text.Encoding.UTF8.GetBytes(ExpInStr.ToString))
        ' The explanation length is whatever was written after the words. For example, a section
        ' whose words start at 200 and take 30 bytes, with the stream now at 250, gives 20.
        mListHeader.Cus_ExpLen = CInt(thisFileStream.Position - mListHeader.Cus_WordsStartPos - mListHeader.Cus_WordsLen)

        'write anno
        mListHeader.Anno_Count = AnnoList.Count
        mListHeader.Anno_StartPos = CInt(thisFileStream.Position)
        WriteListItem(AnnoList.Values, mFileStream, WordsInStr, ExpInStr, True)

        mListHeader.Anno_WordsStartPos = CInt(thisFileStream.Position)
        mFileStream.Write(System.Text.Encoding.UTF8.GetBytes(WordsInStr))
        mListHeader.Anno_WordsLen = CInt(thisFileStream.Position - mListHeader.Anno_WordsStartPos)
        mFileStream.Write(System.Text.Encoding.UTF8.GetBytes(ExpInStr.ToString))
        mListHeader.Anno_NoteLen = CInt(thisFileStream.Position - mListHeader.Anno_WordsStartPos - mListHeader.Anno_WordsLen)

        'write study
        mListHeader.StudyList_Count = StudyList.Count
        mListHeader.StudyList_StartPos = CInt(thisFileStream.Position)
        WriteListItem(StudyList.Values, mFileStream, WordsInStr, ExpInStr, False)

        mListHeader.StudyList_WordsStartPos = CInt(thisFileStream.Position)
        mFileStream.Write(System.Text.Encoding.UTF8.GetBytes(WordsInStr))
        mListHeader.StudyList_WordsLen = CInt(thisFileStream.Position - mListHeader.StudyList_WordsStartPos)
        mFileStream.Write(System.Text.Encoding.UTF8.GetBytes(ExpInStr.ToString))
        mListHeader.StudyList_CusExpLen = CInt(thisFileStream.Position - mListHeader.StudyList_WordsStartPos - mListHeader.StudyList_WordsLen)

        'write hislist
        If HisList.Count > MAX_HISTORY_REC Then
            ' Keeps only the first MAX_HISTORY_REC entries, which are the newest, and replaces
            ' HisList itself, so the in-memory history is trimmed too.
            Dim TmpHis(MAX_HISTORY_REC - 1) As CustomizeListItem
            HisList.CopyTo(0, TmpHis, 0, MAX_HISTORY_REC)
            HisList = New List(Of CustomizeListItem)(TmpHis)
            TmpHis = Nothing
        End If
        mListHeader.His_Count = HisList.Count
        mListHeader.His_StartPos = CInt(thisFileStream.Position)
        ' The texts built here for history are discarded: only the words block is written for this
        ' section.
        WriteListItem(HisList, mFileStream, WordsInStr, ExpInStr, False)

        mListHeader.His_WordsStartPos = CInt(thisFileStream.Position)
        mFileStream.Write(System.Text.Encoding.UTF8.GetBytes(WordsInStr))
        mListHeader.His_WordsLen = CInt(thisFileStream.Position - mListHeader.His_WordsStartPos)

        ' Nothing is written after the history words, so this comes out as zero.
        mListHeader.His_Str1Len = CInt(thisFileStream.Position - mListHeader.His_WordsStartPos - mListHeader.His_WordsLen)

        ' WriteListBinHeader seeks to 0 itself, so this overwrites the placeholder with the real
        ' offsets.
        WriteListBinHeader(mListHeader, mFileStream)

        mFileStream.Close()

        ' File.Delete does not fail when the file is missing, so the first save also works.
        File.Delete(FrDBConstants.myUserAppDataPath + "\Lists.bin")
        File.Move(FrDBConstants.myUserAppDataPath + tempfilename, FrDBConstants.myUserAppDataPath + "\Lists.bin")
        Return True
    End Function

#End Region

#Region "Serialization of LISTS.BIN"
    ''' <summary>
    ''' Reads one fixed-size record of eleven fields: three Int32s, two Int64s and six more Int32s.
    ''' It must mirror WriteListItem field for field. Every item comes back with LazyLoad set, so
    ''' its index is resolved later through GetDbIdx.
    ''' </summary>
    Private Sub ReadListItem(ByRef thisItem As CustomizeListItem, ByVal br As BinaryReader)
        thisItem.dbidx.RecordType = br.ReadInt32
        thisItem.Importants = br.ReadInt32
        ' Ratings are stored minus one, so a stored 0 reads back as rating 1.
        thisItem.Rating = br.ReadInt32 + 1
        thisItem.AddTime = br.ReadInt64
        thisItem.LastReviewTime = br.ReadInt64
        thisItem.dbidx.RecordId = br.ReadInt32
        thisItem.dbidx.LibID = br.ReadInt32
        thisItem.dbidx.LazyLoad = True
        thisItem.SetCategoryID(br.ReadInt32, False)

        ' An item whose category no longer exists in StudyCategory is moved to the default
        ' category.
        If StudyCategoryItem.StudyCatContains(StudyCategory, thisItem.CategoryID) = False Then
            thisItem.SetCategoryID(Default_Study_CatId, False)
        End If
        thisItem.Reserve2 = br.ReadInt32
        thisItem.Reserve3 = br.ReadInt32
    End Sub

    ''' <summary>
    ''' Writes one record per item in collection order, with highlight pairs added for annotations,
    ''' and returns the words and the CusExp texts joined by Chr(1) through strline and str1.
    ''' LoadLists pairs the i-th word and text with the i-th record, so these three orders must
    ''' match.
    ''' </summary>
    Private Sub WriteListItem(ByVal list As ICollection(Of CustomizeListItem), _
                              ByVal bw As BinaryWriter, _
                              ByRef strline As String, _
                              ByRef str1 As String, ByVal IsAnno As Boolean)
        Dim thisListColl As New StringBuilder
        Dim thisExpColl As New StringBuilder
        For Each thisItem In list
            With thisItem
                thisListColl.Append(.Word + Chr(1))
                thisExpColl.Append(.CusExp + Chr(1))
                bw.Write(.dbidx.RecordType)
                bw.Write(.Importants)
                bw.Write(.Rating - 1)
                bw.Write(.AddTime)
                bw.Write(.LastReviewTime)
                bw.Write(.dbidx.RecordId)
                bw.Write(.dbidx.LibID)
                bw.Write(.CategoryID)
                bw.Write(.Reserve2)
                bw.Write(.Reserve3)
                If IsAnno Then
                    bw.Write(.HighLightStr.Count)
                    Dim itemBytes As Byte()
                    ' HighLightStr and HighLightColor are parallel lists. The loop counts
                    ' HighLightStr and indexes HighLightColor at the same position, and the colour
                    ' goes first, as LoadLists expects.
                    For i As Integer = 0 To .HighLightStr.Count - 1
                        itemBytes = System.Text.Encoding.UTF8.GetBytes(.HighLightColor.Item(i))
                        bw.Write(itemBytes.Length)
                        bw.Write(itemBytes)

                        itemBytes = System.Text.Encoding.UTF8.GetBytes(.HighLightStr.Item(i))
                        bw.Write(itemBytes.Length)
                        bw.Write(itemBytes)
                    Next
                End If
            End With
        Next
        strline = thisListColl.ToString()
        str1 = thisExpColl.ToString()
    End Sub

    ''' <summary>
    ''' Reads the fields in the order WriteListBinHeader writes them. Category data is read only at
    ''' format level 2 or above and is appended to mStudyListCategory, which LoadLists has just
    ''' emptied.
    ''' </summary>
    Private Sub ReadListBinHeader(ByRef h As ListHeader, ByVal br As BinaryReader)
        h.MAGIC_WORD1 = br.ReadInt32
        Debug.Assert(h.MAGIC_WORD1 = ListHeader.CONST_MAGIC_WORD1)
        h.MAGIC_WORD2 = br.ReadInt32

        h.Cus_StartPos = br.ReadInt32
        h.Cus_Count = br.ReadInt32
        h.Cus_WordsStartPos = br.ReadInt32
        h.Cus_WordsLen = br.ReadInt32
        h.Cus_ExpLen = br.ReadInt32

        h.Anno_StartPos = br.ReadInt32
        h.Anno_Count = br.ReadInt32
        h.Anno_WordsStartPos = br.ReadInt32
        h.Anno_WordsLen = br.ReadInt32
        h.Anno_NoteLen = br.ReadInt32

        h.StudyList_StartPos = br.ReadInt32
        h.StudyList_Count = br.ReadInt32
        h.StudyList_WordsStartPos = br.ReadInt32
        h.StudyList_WordsLen = br.ReadInt32
        h.StudyList_CusExpLen = br.ReadInt32

        h.His_StartPos = br.ReadInt32
        h.His_Count = br.ReadInt32
        h.His_WordsStartPos = br.ReadInt32
        h.His_WordsLen = br.ReadInt32
        h.His_Str1Len = br.ReadInt32

        TimeLeft = br.ReadInt32

        If h.MAGIC_WORD2 >= 2 Then
            Me.Resvered = br.ReadInt64()
            Dim StudyCatCount As Integer = br.ReadInt32()
            Me.Default_Study_CatId = br.ReadInt32()

            For i As Integer = 0 To StudyCatCount - 1
                Dim scItem As New StudyCategoryItem
                scItem.Id = br.ReadInt32
                scItem.Name = br.ReadString
                ' Colours are stored as ARGB integers and rebuilt with Color.FromArgb.
                scItem.CatColor = Color.FromArgb(br.ReadInt32)
                scItem.AddTime = br.ReadInt64
                mStudyListCategory.Add(scItem)
            Next

        End If

    End Sub

    ''' <summary>
    ''' Always starts at offset 0 and writes the current format constants rather than the header's
    ''' MAGIC fields. The tail, from TimeLeft through the categories, is always written, and the
    ''' reader accepts it at format level 2 or above.
    ''' </summary>
    Private Sub WriteListBinHeader(ByVal h As ListHeader, ByVal bw As BinaryWriter)
        bw.BaseStream.Seek(0, SeekOrigin.Begin)
        bw.Write(ListHeader.CONST_MAGIC_WORD1)
        bw.Write(ListHeader.CONST_MAGIC_WORD2)

        bw.Write(h.Cus_StartPos)
        bw.Write(h.Cus_Count)
        bw.Write(h.Cus_WordsStartPos)
        bw.Write(h.Cus_WordsLen)
        bw.Write(h.Cus_ExpLen)

        bw.Write(h.Anno_StartPos)
        bw.Write(h.Anno_Count)
        bw.Write(h.Anno_WordsStartPos)
        bw.Write(h.Anno_WordsLen)
        bw.Write(h.Anno_NoteLen)

        bw.Write(h.StudyList_StartPos)
        bw.Write(h.StudyList_Count)
        bw.Write(h.StudyList_WordsStartPos)
        bw.Write(h.StudyList_WordsLen)
        bw.Write(h.StudyList_CusExpLen)

        bw.Write(h.His_StartPos)
        bw.Write(h.His_Count)
        bw.Write(h.His_WordsStartPos)
        bw.Write(h.His_WordsLen)
        bw.Write(h.His_Str1Len)

        bw.Write(TimeLeft)
        bw.Write(CLng(Me.Resvered))
        bw.Write(Me.StudyCategory.Count)
        bw.Write(Me.Default_Study_CatId)

        For Each item As StudyCategoryItem In Me.StudyCategory
            bw.Write(item.Id)
            bw.Write(item.Name)
            bw.Write(item.CatColor.ToArgb)
            bw.Write(item.AddTime)
        Next
    End Sub

#End Region

#Region "导入和导出"
    ''' <summary>
    ''' Chooses the importer by the file name's ending: names ending in "txt" (case-sensitive) go to
    ''' the text importer and everything else to the XML one. The method returns True even if the
    ''' dialog is cancelled.
    ''' </summary>
    Public Function ImportStudyList() As Boolean
        Dim ofd As New OpenFileDialog
        ofd.RestoreDirectory = True
        ofd.Filter = "生词本导出文件|*.xml| TXT 单词列表|*.txt"

        If ofd.ShowDialog = Windows.Forms.DialogResult.OK Then
            If ofd.FileName.EndsWith("txt") Then
                ImportStudyListTxt(ofd.FileName)
            Else
                ImportStudyListXML(ofd.FileName)
            End If
        End If

        Return True
    End Function
    ''' <summary>
    ''' Reads one word per line. Trimmed lines of 1 to 299 characters become rating-1 entries in the
    ''' default category. The count shown to the user includes new entries and revived deleted ones,
    ''' but not words already live in the list.
    ''' </summary>
    Public Function ImportStudyListTxt(ByVal fileName As String) As Boolean
        Try
            Dim entryCount As Integer

            Dim fsr As New StreamReader(New IO.FileStream(fileName, FileMode.Open, FileAccess.Read))

            Do While fsr.Peek() > -1
                Dim str As String = fsr.ReadLine.Trim()

                If str.Length > 0 AndAlso str.Length < 300 Then
                    Dim s As New CustomizeListItem
                    s.Word = str
                    s.Rating = 1
                    s.AddTime = Now.ToFileTimeUtc()
                    s.SetCategoryID(Default_Study_CatId, False)

                    Dim ci As CustomizeListItem = Nothing

                    If StudyList.TryGetValue(s.dbidx.UniqueKey, ci) Then
                        If ci.IsItemDeleted = True Then
                            ci.IsItemDeleted = False
                            entryCount += 1
                        Else
                            'another identical word already exists in lists
                        End If
                    Else
                        StudyList.Add(s.dbidx.UniqueKey, s)
                        entryCount += 1
                    End If

                End If
            Loop
            fsr.Close()

            Me.Sync_LastSyncTime = 125911296000000000L
            MsgBox(FrResource.GetText("Customize.Msg.1").Replace("%1", entryCount.ToString), MsgBoxStyle.Information, "西班牙语助手  ")
            Return True
        Catch expS As Exception
            MsgBox(FrResource.GetText("Customize.Msg.2") + expS.ToString, MsgBoxStyle.Critical, "西班牙语助手  ")
            Return False
        End Try
    End Function
    Public Function ImportStudyListXML(ByVal fileName As String) As Boolean

    End Function
    ''' <summary>
    ''' Takes the first child of the document's third top-level node as the container of items. An
    ''' item with a missing or bad attribute is skipped silently. An existing entry with the same
    ''' key is overwritten rather than merged.
    ''' </summary>
    Private Function ImportStudyListXML_Old(ByVal xmldata As String) As Boolean
        Dim entryCount As Integer

        Dim mDoc As New XmlDocument
        ' Turns off resolution of external resources while the XML loads.
        mDoc.XmlResolver = Nothing
        Try
            mDoc.LoadXml(xmldata)

            Dim importRoot As XmlNode = mDoc.ChildNodes(2).ChildNodes(0)
            If importRoot Is Nothing Then Return False

            Dim mList As XmlNodeList = importRoot.ChildNodes

            For Each subNode As XmlNode In mList
                Dim cilItem As New CustomizeListItem

                Try
                    cilItem.Word = subNode.Attributes.GetNamedItem("word").Value
                    If subNode.Attributes.GetNamedItem("rating") Is Nothing Then
                        cilItem.Rating = 1
                    Else
                        cilItem.Rating = Convert.ToInt32(subNode.Attributes.GetNamedItem("rating").Value)
                    End If
                    Dim IsConjugaison As Boolean = Convert.ToBoolean(subNode.Attributes.GetNamedItem("iscg").Value)
                    If IsConjugaison = True Then
                        cilItem.dbidx.RecordType = Convert.ToInt32(subNode.Attributes.GetNamedItem("whichcg").Value)
                    End If
                    Try
                        cilItem.AddTime = Convert.ToDateTime(subNode.Attributes.GetNamedItem("addtime").Value).ToFileTimeUtc()
                    Catch
                        cilItem.AddTime = Now.ToFileTimeUtc()
                    End Try

                    cilItem.SetCategoryID(Default_Study_CatId, False)

                    StudyList.Item(cilItem.dbidx.UniqueKey) = cilItem

                Catch
                End Try
            Next

            MsgBox(FrResource.GetText("Customize.Msg.1").Replace("%1", entryCount.ToString), MsgBoxStyle.Information, "西班牙语助手  ")
            Return True

        Catch expS As Exception
            MsgBox(FrResource.GetText("Customize.Msg.2") + expS.ToString, MsgBoxStyle.Critical, "西班牙语助手  ")
        End Try
        Return False
    End Function

    Public Function PerformBackup(ByVal mLoc As String) As Boolean

    End Function

    ''' <summary>
    ''' Writes each non-Nothing item as a CustomizeListItem element whose attributes hold the same
    ''' fields as the binary record, with the rating stored as is rather than minus one. For
    ''' annotations, each highlight string is written as Base64 of its UTF-8 bytes, paired with its
    ''' colour.
    ''' </summary>
    Private Sub WriteXMLItem(ByVal w As XmlTextWriter, ByVal list As ICollection(Of CustomizeListItem), Optional ByVal isAnno As Boolean = False)
        For Each cilitem As CustomizeListItem In list
            If cilitem Is Nothing = False Then
                w.WriteStartElement("CustomizeListItem")
                w.WriteAttributeString("word", cilitem.Word)
                w.WriteAttributeString("str1", cilitem.CusExp)
                w.WriteAttributeString("ItemType", cilitem.dbidx.RecordType)
                w.WriteAttributeString("Importants", cilitem.Importants)
                w.WriteAttributeString("Rating", cilitem.Rating)
                w.WriteAttributeString("AddTime", cilitem.AddTime)
                w.WriteAttributeString("LastReviewTime", cilitem.LastReviewTime)
                w.WriteAttributeString("FakeRecordID", cilitem.dbidx.RecordId)
                w.WriteAttributeString("FakeLibID", cilitem.dbidx.LibID)
                w.WriteAttributeString("Reserve1", cilitem.CategoryID)
                w.WriteAttributeString("Reserve2", cilitem.Reserve2)
                w.WriteAttributeString("Reserve3", cilitem.Reserve3)
                If isAnno AndAlso cilitem.HighLightColor IsNot Nothing Then
                    For i As Integer = 0 To cilitem.HighLightColor.Count - 1
                        w.WriteStartElement("highlight")
                        w.WriteAttributeString("highlightcolor", cilitem.HighLightColor.Item(i))
                        w.WriteAttributeString("highlightpos", System.Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(cilitem.HighLightStr.Item(i))))
                        w.WriteEndElement()
                    Next
                End If
                w.WriteEndElement()
            End If
        Next
    End Sub

    Public Function PerformRestore(ByVal mLoc As String) As Boolean

    End Function
 
#End Region

#Region "Annotation('wordkey' as key and 'exp in chinese' as Value.)"
    ''' <summary>
    ''' Finds or creates the annotation for this index and revives it if it was deleted, then edits
    ''' its note in a dialog. A newly created entry stays in AnnoList even when the dialog is
    ''' cancelled, while the note is saved only on OK.
    ''' </summary>
    Public Sub AddNote(ByVal dbIdx As DBIndex)
        Dim myCusListItem As CustomizeListItem = Nothing
        Dim sKey As String = dbIdx.UniqueKey

        If AnnoList.TryGetValue(sKey, myCusListItem) = False Then
            myCusListItem = New CustomizeListItem(True)
            myCusListItem.dbidx = dbIdx.GetClone()
            myCusListItem.AddTime = Now.ToFileTimeUtc()
            AnnoList.Add(sKey, myCusListItem)
        Else
            myCusListItem.IsItemDeleted = False
        End If

        Dim noteDialog As New frmAnnoAdd(myCusListItem.CusExp, myCusListItem.Word)
        If noteDialog.ShowDialog = Windows.Forms.DialogResult.OK Then
            myCusListItem.CusExp = noteDialog.myAnnoText
            Call PerformAutoSave()
        End If
        noteDialog.Dispose()

    End Sub

    Public Sub ShowAnno(ByVal dbidx As DBIndex, ByVal htmlControl As Html.HtmlControl)
    End Sub

    Public Function RemoveAnnoHighlight(ByVal dbidx As DBIndex, ByVal htmlCtrl As Html.HtmlControl) As Boolean

    End Function

    ''' <summary>
    ''' Appends one highlight, keeping HighLightStr and HighLightColor the same length, so that the
    ''' same index pairs a string with its colour.
    ''' </summary>
    Public Sub AddHighLight(ByVal dbIdx As DBIndex, ByVal selectionStr As String, ByVal selectionColor As String)
        Dim myCusListItem As CustomizeListItem

        Dim sKey As String = dbIdx.UniqueKey
        If AnnoList.TryGetValue(sKey, myCusListItem) = False Then
            myCusListItem = New CustomizeListItem(True)
            myCusListItem.dbidx = dbIdx.GetClone()
            myCusListItem.AddTime = Now.ToFileTimeUtc()
            AnnoList.Add(sKey, myCusListItem)
        Else
            myCusListItem.IsItemDeleted = False
        End If
        myCusListItem.HighLightStr.Add(selectionStr)
        myCusListItem.HighLightColor.Add(selectionColor)
        Call PerformAutoSave()
    End Sub
#End Region

#Region "Read history"
    ''' <summary>
    ''' Inserts the new entry at the front after removing the entries before currentHisIdx. In this
    ''' comparison Nothing counts as 0, so the removal happens only when the index is nonzero. For
    ''' example, with currentHisIdx 2, entries 0 and 1 are dropped before the insert.
    ''' </summary>
    Public Sub AddHistory(ByVal dbIdx As DBIndex)
        If dbIdx Is Nothing Then Exit Sub

        Dim myCusListItem As New CustomizeListItem
        myCusListItem.dbidx = dbIdx
        myCusListItem.AddTime = Now.ToFileTimeUtc()

        If currentHisIdx <> Nothing Then HisList.RemoveRange(0, currentHisIdx)

        HisList.Insert(0, myCusListItem)
        currentHisIdx = 0
    End Sub
#End Region

#Region "添加或删除生词本"
    ''' <summary>
    ''' Returns True when the word is added or a deleted entry is revived, and False when a live
    ''' entry already exists, in which case its rating and category stay unchanged. The category is
    ''' set only if it is a known category, and it is also recorded in CategoryTag without
    ''' duplicates.
    ''' </summary>
    Public Function AddStudyList(ByVal dbIdx As DBIndex, ByVal Rating As Integer, ByVal Category As Integer) As Boolean
        Dim myCusListItem As CustomizeListItem = Nothing

        If StudyList.TryGetValue(dbIdx.UniqueKey, myCusListItem) = False Then '不在列表里
            myCusListItem = New CustomizeListItem
            myCusListItem.dbidx = dbIdx.GetClone
            myCusListItem.AddTime = Now.ToFileTimeUtc()
            myCusListItem.Rating = Rating
            If StudyCategoryItem.StudyCatContains(Me.StudyCategory, Category) Then
                myCusListItem.SetCategoryID(Category, True)
                If myCusListItem.CategoryTag.Contains(Category) = False Then
                    myCusListItem.CategoryTag.Add(Category)
                End If
            End If

            StudyList.Add(dbIdx.UniqueKey, myCusListItem)
            PerformAutoSave()
            Return True
        Else '已在生词列表里
            If myCusListItem.IsItemDeleted Then
                myCusListItem.IsItemDeleted = False
                myCusListItem.Rating = Rating
                myCusListItem.dbidx = dbIdx.GetClone
                If StudyCategoryItem.StudyCatContains(Me.StudyCategory, Category) Then
                    myCusListItem.SetCategoryID(Category, True)
                    If myCusListItem.CategoryTag.Contains(Category) = False Then
                        myCusListItem.CategoryTag.Add(Category)
                    End If
                End If
                Return True
            Else
                Return False
            End If
        End If
    End Function

 
    ''' <summary>
    ''' A rating below 1 soft-deletes an existing entry and passes -1 to the HTML view. Any other
    ''' rating updates the entry and revives it. A word not yet in the list is added to the default
    ''' category instead, and a balloon shows the default category's live count.
    ''' </summary>
    Public Function UpdateStudyListRating(ByVal dbIdx As DBIndex, ByVal Rating As Integer, _
                                          ByVal html As Html.HtmlControl, ByVal myNotifyIcon As NotifyIcon) As Boolean
        Dim CusListItem As CustomizeListItem
        If StudyList.TryGetValue(dbIdx.UniqueKey, CusListItem) Then
            '修改评分
            If Rating < 1 Then
                Rating = -1    '删除
                CusListItem.Delete()
            Else
                CusListItem.Rating = Rating
                CusListItem.AddDate = Now
                CusListItem.IsItemDeleted = False
            End If
            PerformAutoSave()
        Else
            '增加到默认生词本
            AddStudyList(dbIdx, Rating, Default_Study_CatId)

            myNotifyIcon.ShowBalloonTip(5000, _
            FrResource.GetText("FrmMain.Ballon.StudyTitle"), _
                                                             String.Format(FrResource.GetText("FrmMain.Ballon.Study"), dbIdx.Word, GetStudyListRealCount(Default_Study_CatId).ToString), _
                                                             ToolTipIcon.Info)

        End If

        If html Is Nothing = False Then
            html.SetStudyRating(Rating)
        End If

        Return True

    End Function
#End Region

#Region "Others"
    ''' <summary>
    ''' Counts only entries that are not deleted, so soft-deleted words are left out of totals.
    ''' </summary>
    Public Function GetStudyListRealCount(ByVal CatId As Integer) As Integer
        Dim entryCount As Integer = 0
        For Each cli As CustomizeListItem In StudyList.Values
            If cli.CategoryID = CatId AndAlso cli.IsItemDeleted = False Then
                entryCount += 1
            End If
        Next

        Return entryCount
    End Function
    ''' <summary>
    ''' Returns 0 both for words that are absent and for deleted ones.
    ''' </summary>
    Public Function GetStudyListRating(ByVal dbIdx As DBIndex) As Integer
        Dim myCusListItem As CustomizeListItem = Nothing
        If StudyList.TryGetValue(dbIdx.UniqueKey, myCusListItem) AndAlso myCusListItem.IsItemDeleted = False Then
            Return myCusListItem.Rating
        Else
            Return 0
        End If
    End Function
    ''' <summary>
    ''' Looks for the list manager window by its localized title and returns quietly if it is not
    ''' open. When it is open, the lists are saved first so the window sees current data, then a
    ''' custom message is sent.
    ''' </summary>
    Public Sub SendMsgToListMng()
        Dim lngWnd As Integer = 0
        Dim strWndClass As String = Nothing
        Dim strWndTitle As String = FrResource.GetText("ListMng.Text") + "西班牙语助手  "
        Dim hwndSidebar As IntPtr = SystemCtrl.FindWindow(strWndClass, strWndTitle)
        lngWnd = hwndSidebar.ToInt32
        If lngWnd = 0 Then Return
        SaveLists()
        SystemCtrl.SendMessage(lngWnd, &H402, 0, 0)
    End Sub

#End Region

#Region "分类.Categorization"
    ''' <summary>
    ''' Refuses when at most one live category remains, a count that includes the category being
    ''' removed. Otherwise it soft-deletes every study word in that category and marks the category
    ''' deleted. It returns False for an id that StudyCatContains does not find.
    ''' </summary>
    Public Function RemoveCategory(ByVal CatID As Integer) As Boolean
        '不能删除所有分类
        Dim catCounter As Integer
        For Each catItem As StudyCategoryItem In StudyCategory
            If catItem.IsItemDeleted = False Then
                catCounter += 1
            End If
        Next

        If catCounter <= 1 Then
            MsgBox(FrResource.GetText("FrmCat.DelInfo2"), MsgBoxStyle.Information, "西班牙语助手  ")
            Return False
        End If

        If StudyCategoryItem.StudyCatContains(StudyCategory, CatID) Then
            '删除分类下的生词
            For Each studyItem As CustomizeListItem In StudyList.Values
                If studyItem.CategoryID = CatID Then studyItem.Delete()
            Next
            For Each rcItem As StudyCategoryItem In StudyCategory
                If rcItem.Id = CatID Then
                    rcItem.Delete() '标记为删除
                Else
                    ' When the default category is removed, the default moves to the first other
                    ' category in list order that is not deleted.
                    If Default_Study_CatId = CatID AndAlso rcItem.IsItemDeleted = False Then
                        '删除的是默认生词本，则将第一个分类置为默认生词本
                        Default_Study_CatId = rcItem.Id
                    End If
                End If
            Next
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Returns the smallest id from 1 upward that StudyCatContains reports absent from
    ''' mStudyListCategory, so ids {0, 1, 3} give 2. It reads the backing field directly, so no
    ''' default category is added.
    ''' </summary>
    Public Function GetNewCatId() As Integer
        For cidx As Integer = 1 To Integer.MaxValue
            If StudyCategoryItem.StudyCatContains(mStudyListCategory, cidx) = False Then
                Return cidx
            End If
        Next
    End Function
#End Region

End Class
