' Stores a user's study list, annotations, custom words, lookup history and study categories in a
' local SQLite file, and reads and writes them for the rest of the program. The constructor
' creates the schema when the file is missing, then moves any older binary list store into the
' tables. Most members open the one shared connection around a single statement and close it
' again. The newconn = False paths and SqlBeginTransaction instead expect the caller to hold the
' connection open for a batch. Removals set deleted and local_update on the row instead of
' deleting it, so the list getters with updateOnly can also return tombstones. Backup and restore
' write and read an XML document, and import accepts plain text word lists or older XML exports.
Imports System.Data.SQLite

''' <summary>
''' SQLite DB based customization handler
''' </summary>
Public Class CustomizeSQL
    ''' <summary>
    ''' One connection is shared by every member. Members passed newconn = False, and the bodies of
    ''' SqlBeginTransaction and SqlEndTransaction, run on it while it is already open; all other
    ''' paths open and close it themselves.
    ''' </summary>
    Dim sqlConn As SQLiteConnection
    ''' <summary>
    ''' Compared with the dbver row in app_config when an existing file is opened. InitSQLDB writes
    ''' "4" for a new file, so a fresh database starts at this version.
    ''' </summary>
    Const CURRENT_DB_VER As Integer = 4
    Public TimeLeft As Integer = 50
    ''' <summary>
    ''' Returned by Sync_LastSyncTime when no value is stored or the stored text cannot be parsed.
    ''' ImportStudyListTxt writes it back to reset the stored sync time after an import.
    ''' </summary>
    Public Const ZERO_TIME As Long = 125911296000000000
    Public NeedRefreshAnno As Boolean

    Sub LoadLists()

    End Sub

    ''' <summary>
    ''' Only the history list is held in memory between saves. The study, annotation, custom word
    ''' and category changes are written to their tables as they happen, so history is the only list
    ''' that needs saving here.
    ''' </summary>
    Sub SaveLists(ByRef config As Configuration)
        SqlSaveHistoryList(config)
    End Sub

    Public Sub New()
        ' The database lives in the per-user application data folder under a fixed file name, so
        ' every instance of this class works on the same file.
        Dim dbfile As String = IO.Path.Combine(FrDataBase.FrDBConstants.myUserAppDataPath, "study.db")
        If IO.File.Exists(dbfile) Then
            sqlConn = New SQLiteConnection("Data Source=" + dbfile)
            ' For an existing file, the dbver row is read through SqlExecuteScalar, which opens
            ' and closes the connection itself. An older version runs UpgradeSQLDB before the
            ' class is used.
            If CType(SqlExecuteScalar("SELECT value FROM [app_config] WHERE key = ""dbver"" LIMIT 1"), Integer) < CURRENT_DB_VER Then UpgradeSQLDB()
        Else
            ' For a missing file, the connection is only configured here; InitSQLDB opens it,
            ' which creates the file, and then builds the schema.
            sqlConn = New SQLiteConnection("Data Source=" + dbfile)
            InitSQLDB()
        End If
        ' Runs on every construction. It acts only when the legacy store loads, and after copying
        ' it renames that file, so later starts find nothing to migrate.
        UpgradeLegacyDB()
    End Sub

    ''' <summary>
    ''' Every table and index is created by one multi-statement command in a single ExecuteNonQuery.
    ''' The unique indexes on cus_studyrate(word, record_type), cus_annotation(word, record_type),
    ''' cus_cusword(word) and app_config(key), plus the primary key on cus_categories(id), are what
    ''' make the INSERT OR REPLACE statements in the save methods overwrite an existing row instead
    ''' of adding a second one.
    ''' </summary>
    Private Sub InitSQLDB()
        sqlConn.Open()
        Dim sqlCmd As SQLiteCommand = sqlConn.CreateCommand()
        sqlCmd.CommandText = "CREATE TABLE [app_config] (key text,value text); " & _
            "CREATE TABLE [cus_annotation] (word text NOT NULL,record_type integer NOT NULL,fake_record_id integer,fake_lib_id integer,time_stamp integer,highlight text,note text,legacy_highlight text,deleted boolean DEFAULT 0, local_update boolean, server_timestamp integer, local_timestamp integer); " & _
            "CREATE TABLE [cus_categories] (name text NOT NULL,style text,order_seed integer, time_stamp integer,deleted boolean DEFAULT 0,id text NOT NULL PRIMARY KEY, local_update boolean, server_timestamp integer, local_timestamp integer); " & _
            "CREATE TABLE [cus_history] (word text NOT NULL,record_type integer NOT NULL,fake_record_id integer,fake_lib_id integer,time_stamp integer, deleted boolean DEFAULT 0, local_update boolean, server_timestamp integer, local_timestamp integer); " & _
            "CREATE TABLE [cus_studyrate] (word text NOT NULL,record_type integer NOT NULL,fake_record_id integer,fake_lib_id integer,time_stamp integer,rating integer, category_tag text, deleted boolean DEFAULT 0, local_update boolean, server_timestamp integer, local_timestamp integer); " & _
            "CREATE TABLE [cus_cusword] (word text NOT NULL,exp text NOT NULL,time_stamp integer, deleted boolean DEFAULT 0, local_update boolean, server_timestamp integer, local_timestamp integer); " & _
            "CREATE TABLE [libs_config] (libid integer NOT NULL,path text,visible integer); " & _
            "CREATE TABLE [libs_order] (libid integer,list_type integer); " & _
            "CREATE TABLE [reader_history] (file_path text,position integer); " & _
            "CREATE TABLE media_info (uuid text NOT NULL,title text NOT NULL,excerpt text,has_audio boolean NOT NULL,has_image boolean NOT NULL,downloads_count integer,res_tags text,author text,like_count integer,dislike_count integer,lang_id integer NOT NULL,res_add_time integer NOT NULL,res_create_time integer NOT NULL,channel_id text, channel_name text, thumbnail_url text,publisher_id text, publisher_name text, local_read_count integer); " & _
            "CREATE TABLE media_history (uuid text UNIQUE,media_pos integer); " & _
            "CREATE UNIQUE INDEX app_setting ON app_config(key); " & _
            "CREATE UNIQUE INDEX reader_his_item ON reader_history(file_path); " & _
            "CREATE UNIQUE INDEX media_history_idx ON media_history(uuid); " & _
            "CREATE UNIQUE INDEX idx_media_uuid ON media_info(uuid); " & _
            "CREATE UNIQUE INDEX idx_study_item ON cus_studyrate(word,record_type); " & _
            "CREATE UNIQUE INDEX idx_anno_item ON cus_annotation(word,record_type); " & _
            "CREATE UNIQUE INDEX idx_cusword_item ON cus_cusword(word); " & _
            "CREATE INDEX idx_media_channel ON media_info(channel_id); " & _
            "CREATE INDEX idx_media_create_time ON media_info(res_create_time); " & _
            "CREATE INDEX idx_sync_history ON cus_history(local_update, deleted); " & _
            "CREATE INDEX idx_sync_study ON cus_studyrate(local_update, deleted); " & _
            "CREATE INDEX idx_sync_annotation ON cus_annotation(local_update, deleted); " & _
            "CREATE INDEX idx_sync_category ON cus_categories(local_update, deleted); " & _
            "INSERT INTO [app_config] (key, value) VALUES (""dbver"", ""4"");"
        sqlCmd.ExecuteNonQuery()
        sqlConn.Close()
    End Sub

    Private Sub UpgradeSQLDB()

    End Sub

    ''' <summary>
    ''' Opens the connection and leaves it open with a transaction started. Every call must be
    ''' paired with SqlEndTransaction. In between, save methods must be called with newconn = False
    ''' so they do not try to reopen the connection.
    ''' </summary>
    Sub SqlBeginTransaction()
        sqlConn.Open()
        SqlExecuteNonQuery("BEGIN;", sqlConn)
    End Sub

    ''' <summary>
    ''' In SQLite, END commits the open transaction, the same as COMMIT. The connection is closed
    ''' afterwards, so the normal open-per-call methods work again.
    ''' </summary>
    Sub SqlEndTransaction()
        SqlExecuteNonQuery("END;", sqlConn)
        sqlConn.Close()
    End Sub

    ''' <summary>
    ''' Runs a statement on whatever connection it is handed without opening it. The parameter
    ''' shadows the field, and callers pass the field after opening it themselves.
    ''' </summary>
    Private Sub SqlExecuteNonQuery(ByVal cmd As String, ByVal sqlConn As SQLiteConnection)
        Dim sqlCmd As SQLiteCommand = sqlConn.CreateCommand()
        sqlCmd.CommandText = cmd
        sqlCmd.ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' Opens and closes the connection around a single scalar query. ExecuteScalar gives Nothing
    ''' when no row matches, which the callers test for to fall back to a default.
    ''' </summary>
    Private Function SqlExecuteScalar(ByVal cmd As String) As Object
        sqlConn.Open()
        Dim reVal As Object
        Dim sqliteCmd As SQLiteCommand = sqlConn.CreateCommand()
        sqliteCmd.CommandText = cmd
        reVal = sqliteCmd.ExecuteScalar()
        sqlConn.Close()
        Return reVal
    End Function

    ''' <summary>
    ''' Loads the legacy binary lists and, if that succeeds, copies categories, study items,
    ''' annotations and custom words into their tables inside one transaction, with every save using
    ''' newconn = False. The legacy file is then renamed to Lists.bin.old. The Finally block ends
    ''' the transaction whether or not the copy completed, so rows saved before an exception are
    ''' committed and the connection is closed.
    ''' </summary>
    Private Function UpgradeLegacyDB() As Boolean
        Dim listcont As New CustomizeClassLegacy()
        Dim dbfile As String
        If listcont.LoadLists() Then
            Try
                sqlConn.Open()
                SqlExecuteNonQuery("BEGIN;", sqlConn)
                For Each catItem As StudyCategoryItem In listcont.StudyCategory
                    SqlSaveCategoryItem(ConvertLegacyCategoryItem(catItem), False)
                Next

                For Each st As KeyValuePair(Of String, CustomizeListItem) In listcont.StudyList
                    SqlSaveStudyListItem(ConvertLegacyCustomizeItem(st.Value, CustomizeListType.StudyList), False)
                Next

                For Each st As KeyValuePair(Of String, CustomizeListItem) In listcont.AnnoList
                    SqlSaveAnnoListItem(ConvertLegacyCustomizeItem(st.Value, CustomizeListType.AnnoList), False)
                Next

                For Each st As KeyValuePair(Of String, CustomizeListItem) In listcont.CusWordList
                    SqlSaveCustomWordItem(ConvertLegacyCustomizeItem(st.Value, CustomizeListType.CustomWordsList), False)
                Next

                dbfile = FrDataBase.FrDBConstants.myUserAppDataPath & "\Lists.bin"
                ' File.Move throws when the destination already exists, so any earlier .old copy
                ' is deleted first.
                If IO.File.Exists(dbfile & ".old") Then IO.File.Delete(dbfile & ".old")
                IO.File.Move(dbfile, dbfile & ".old")
            Finally
                SqlExecuteNonQuery("END;", sqlConn)
                sqlConn.Close()
            End Try
        End If
    End Function

    ''' <summary>
    ''' Copies the name, id, add date and deleted flag from the legacy category. Order seed and sync
    ''' timestamps keep the defaults of a new StudyCategoryItemSQL.
    ''' </summary>
    Private Function ConvertLegacyCategoryItem(ByVal item As StudyCategoryItem) As StudyCategoryItemSQL
        Dim reitem As New StudyCategoryItemSQL
        reitem.Name = item.Name
        reitem.CategoryId = item.Id
        reitem.ItemAddtime = item.AddDate
        reitem.Tombstone = item.IsItemDeleted
        Return reitem
    End Function

    Private Function ConvertLegacyCustomizeItem(ByVal item As CustomizeListItem, ByVal listType As CustomizeListType) As CustomizeListItemSQL
        Dim reitem As New CustomizeListItemSQL()
        reitem.dbidx = item.dbidx
        reitem.Rating = item.Rating
        reitem.CategoryTagLine = item.CategoryTagLine
        reitem.userExp = item.CusExp
        reitem.ItemAddtime = item.AddDate
        reitem.Tombstone = item.IsItemDeleted
        If listType = CustomizeListType.AnnoList Then
            reitem.Note = item.CusExp
            For i As Integer = 0 To item.HighLightStr.Count - 1
                Dim highlighttext As String = Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(item.HighLightStr(i))) & "@" & item.HighLightColor(i)
                ' In Visual Basic, a string compared with Nothing is equal when it is empty, so
                ' the "$" separator is added only from the second highlight onward.
                If reitem.LegacyHighlight <> Nothing Then
                    reitem.LegacyHighlight &= "$"
                End If
                reitem.LegacyHighlight &= highlighttext
            Next
        ElseIf listType = CustomizeListType.CustomWordsList Then
            reitem.userExp = item.CusExp
        End If
        Return reitem
    End Function

    ''' <summary>
    ''' 上一次的同步时间，UTC
    ''' </summary>
    Public Property Sync_LastSyncTime() As Long
        Get
            ' Reads the LastSyncTime row. A missing row, a value that does not parse as Long, or
            ' any database error all return ZERO_TIME instead of throwing.
            Try
                Dim reval As Object = SqlExecuteScalar("SELECT value FROM [app_config] WHERE key = 'LastSyncTime'")
                If reval Is Nothing Then Return ZERO_TIME
                Return Long.Parse(reval.ToString())
            Catch ex As Exception
                Return ZERO_TIME
            End Try
        End Get
        Set(ByVal value As Long)
            ' The unique index on app_config(key) makes INSERT OR REPLACE keep a single
            ' LastSyncTime row. The setter opens and closes the connection itself, so it must not
            ' be used inside a transaction.
            Dim sqlCmd As SQLiteCommand = sqlConn.CreateCommand()
            sqlCmd.CommandText = "INSERT OR REPLACE INTO [app_config] (key, value) VALUES (@key, @value)"
            sqlCmd.Parameters.AddWithValue("key", "LastSyncTime")
            sqlCmd.Parameters.AddWithValue("value", value)
            sqlConn.Open()
            sqlCmd.ExecuteNonQuery()
            sqlConn.Close()
        End Set
    End Property

    ''' <summary>
    ''' Binds the five sync columns shared by the category, study, annotation, custom word and
    ''' history tables. Each time is converted with PTimeFromDateTime. The caller's statement must
    ''' name exactly these parameters, and the function returns True in every case.
    ''' </summary>
    Private Function SqlSaveCustomizeBaseItem(ByVal item As SyncItemBase, ByRef sqlCmd As SQLiteCommand) As Boolean
        sqlCmd.Parameters.AddWithValue("@time_stamp", SyncItemBase.PTimeFromDateTime(item.ItemAddtime))
        sqlCmd.Parameters.AddWithValue("@local_timestamp", SyncItemBase.PTimeFromDateTime(item.LocalTimestamp))
        sqlCmd.Parameters.AddWithValue("@server_timestamp", SyncItemBase.PTimeFromDateTime(item.ServerTimestamp))
        sqlCmd.Parameters.AddWithValue("@local_update", item.LocalUpdate)
        sqlCmd.Parameters.AddWithValue("@deleted", item.Tombstone)
        Return True
    End Function
    ''' <summary>
    ''' The stored text of a time column ("yyyyMMddTHHmmss"). The columns are declared integer, so
    ''' reading them as values gives only the leading number; the text is read as it is.
    ''' </summary>
    Private Shared Function PTimeText(ByVal sr As SQLiteDataReader, ByVal column As String) As String
        Dim i As Integer = sr.GetOrdinal(column)
        ' A NULL column becomes an empty string, which is what DateTimeFromPTime receives for an
        ' unset time.
        If sr.IsDBNull(i) Then Return ""
        Return sr.GetTextReader(i).ReadToEnd
    End Function

    ''' <summary>
    ''' Fills the shared sync fields from a row that has the deleted and local_update columns. The
    ''' category and study readers use it. The annotation and custom word readers set the same time
    ''' fields directly and leave LocalUpdate as constructed.
    ''' </summary>
    Private Sub SqlReadCustomizeBaseItem(ByVal item As SyncItemBase, ByVal sr As SQLiteDataReader)
        item.Tombstone = CBool(sr("deleted"))
        item.LocalUpdate = CBool(sr("local_update"))
        item.ItemAddtime = SyncItemBase.DateTimeFromPTime(PTimeText(sr, "time_stamp"))
        item.LocalTimestamp = SyncItemBase.DateTimeFromPTime(PTimeText(sr, "local_timestamp"))
        item.ServerTimestamp = SyncItemBase.DateTimeFromPTime(PTimeText(sr, "server_timestamp"))
    End Sub

    Function SqlDeleteStudyListItem(ByVal dbidx As FrDataBase.DBIndex) As Boolean
        Dim sqlCmd As SQLiteCommand = sqlConn.CreateCommand()
        ' The row is kept as a tombstone with local_update set, so the next sync sends the removal.
        ' The lists read only deleted = 0, and a later save of the same word and type replaces it.
        sqlCmd.CommandText = "UPDATE [cus_studyrate] SET deleted = 1, local_update = 1, local_timestamp = @local_timestamp WHERE word = @word COLLATE NOCASE AND record_type = @record_type"
        ' With COLLATE NOCASE, the row matches the word in any letter case, but only for the given
        ' record type.
        sqlCmd.Parameters.AddWithValue("@word", dbidx.Word)
        sqlCmd.Parameters.AddWithValue("@record_type", dbidx.RecordType)
        sqlCmd.Parameters.AddWithValue("@local_timestamp", SyncItemBase.PTimeFromDateTime(Now))
        sqlConn.Open() : sqlCmd.ExecuteNonQuery() : sqlConn.Close()
        Return True
    End Function

    ''' <summary>
    ''' -1 marks the value as not yet read from app_config, so the first Get goes to the database
    ''' and later reads come from this field.
    ''' </summary>
    Private _defaultStudyCategory As Long = -1
    Public Property CurrentDefaultStudyCategory() As Long
        Get
            If _defaultStudyCategory = -1 Then
                Dim reval As Object = SqlExecuteScalar("SELECT value FROM [app_config] WHERE key = 'CurrentDefaultStudyCategory'")
                ' A database that has never stored a default category reports 0. This is also the
                ' id that StudyCategory gives the category it creates for an empty table.
                If reval Is Nothing Then
                    _defaultStudyCategory = 0
                Else
                    ' The value column is text, so the stored string is converted to Long here.
                    _defaultStudyCategory = CType(reval, Long)
                End If
            End If
            Return _defaultStudyCategory
        End Get
        Set(ByVal value As Long)
            _defaultStudyCategory = value
            Dim sqlCmd As SQLiteCommand = sqlConn.CreateCommand()
            sqlCmd.CommandText = "INSERT OR REPLACE INTO [app_config] (key, value) VALUES (@key, @value)"
            sqlCmd.Parameters.AddWithValue("key", "CurrentDefaultStudyCategory")
            sqlCmd.Parameters.AddWithValue("value", value)
            ' Restore and sync set it inside their transaction, which holds the connection open.
            Dim inTransaction As Boolean = sqlConn.State = ConnectionState.Open
            If Not inTransaction Then sqlConn.Open()
            sqlCmd.ExecuteNonQuery()
            If Not inTransaction Then sqlConn.Close()
        End Set
    End Property

    ''' <summary>
    ''' Holds the live categories sorted by order_seed and name. Nothing means the list must be
    ''' reloaded; EmptyStudyListCategoryCache and GetStudyCategoryLegacy both reset it.
    ''' </summary>
    Private _studyListCategory As List(Of StudyCategoryItemSQL)
    Public ReadOnly Property StudyCategory() As List(Of StudyCategoryItemSQL)
        Get
            ' On the first read after a reset, the cache is loaded. If no live category exists,
            ' one is created with a fixed default name and the current default category id and
            ' saved at once, so the returned list is not empty after this getter.
            If _studyListCategory Is Nothing Then
                SqlGetCategoryList()
                If _studyListCategory.Count = 0 Then
                    _studyListCategory.Add(New StudyCategoryItemSQL("我的生词本", CurrentDefaultStudyCategory))
                    SqlSaveCategoryItem(_studyListCategory.Item(0), True)
                End If
            End If
            Return _studyListCategory
        End Get
    End Property

    Sub EmptyStudyListCategoryCache()
        _studyListCategory = Nothing
    End Sub

    ''' <summary>
    ''' Creates and saves a new category at the end of the ordering. The id is the current UTC file
    ''' time divided by 10^8 plus a random non-negative Int32. For example, a file time of
    ''' 130000000000000000 gives 1300000000, and a random 12345 makes the id 1300012345.
    ''' </summary>
    Public Function AddCategoryItem(ByVal categoryName As String) As StudyCategoryItemSQL
        Dim reval As New StudyCategoryItemSQL
        reval.Name = categoryName
        Dim rand As New Random()
        reval.CategoryId = CType(Now.ToFileTimeUtc / 10 ^ 8, Long) + rand.Next()
        ' The order seed is one more than the last cached category's seed, which puts the new
        ' category after all existing ones in the order_seed sort. StudyCategory is non-empty
        ' after its getter runs, so Count - 1 is a valid index.
        reval.OrderSeed = StudyCategory.Item(StudyCategory.Count - 1).OrderSeed + 1
        reval.Update()
        StudyCategory.Add(reval)
        SqlSaveCategoryItem(reval, True)
        Return reval
    End Function

    ''' <summary>
    ''' Writes the whole category row keyed on the id primary key. Any existing row with that id is
    ''' replaced, and columns not listed, such as style, come back NULL. With newconn = True it
    ''' opens and closes the connection; with False it expects the caller to have opened it.
    ''' </summary>
    Public Function SqlSaveCategoryItem(ByVal item As StudyCategoryItemSQL, ByVal newconn As Boolean) As Boolean
        Dim sqlCmd As SQLiteCommand = sqlConn.CreateCommand()
        sqlCmd.CommandText = "INSERT OR REPLACE INTO [cus_categories] (id, name, order_seed, time_stamp, deleted, local_update, local_timestamp, server_timestamp) VALUES(@id, @name, @order_seed, @time_stamp, @deleted, @local_update, @local_timestamp, @server_timestamp)"
        SqlSaveCustomizeBaseItem(item, sqlCmd)
        sqlCmd.Parameters.AddWithValue("@id", item.CategoryId)
        sqlCmd.Parameters.AddWithValue("@name", item.Name)
        sqlCmd.Parameters.AddWithValue("@order_seed", item.OrderSeed)
        If newconn Then sqlConn.Open()
        sqlCmd.ExecuteNonQuery()
        If newconn Then sqlConn.Close()
        Return True
    End Function

    ''' <summary>
    ''' Rebuilds the cache from live rows only, sorted by order_seed and then name. StudyCategory
    ''' and the category editing methods rely on this order.
    ''' </summary>
    Private Sub SqlGetCategoryList()
        _studyListCategory = New List(Of StudyCategoryItemSQL)
        Dim sqlCmd As SQLiteCommand = sqlConn.CreateCommand()
        sqlCmd.CommandText = "SELECT * FROM [cus_categories] WHERE deleted = 0 ORDER BY order_seed, name"
        sqlConn.Open()
        Dim sr As SQLiteDataReader = sqlCmd.ExecuteReader()
        Do While sr.Read()
            Dim cusitem As New StudyCategoryItemSQL()
            cusitem.CategoryId = CType(sr("id"), Long)
            cusitem.Name = sr("name").ToString
            cusitem.OrderSeed = CType(sr("order_seed"), Integer)
            SqlReadCustomizeBaseItem(cusitem, sr)
            _studyListCategory.Add(cusitem)
        Loop
        sr.Close() : sqlConn.Close()
    End Sub

    ''' <summary>
    ''' Unlike SqlGetCategoryList, this reads every row, tombstones included, in no set order. It
    ''' returns a new list and does not touch the cache.
    ''' </summary>
    Public Function SqlGetAllCategoryList() As List(Of StudyCategoryItemSQL)
        Dim reList As New List(Of StudyCategoryItemSQL)
        Dim sqlCmd As SQLiteCommand = sqlConn.CreateCommand()
        sqlCmd.CommandText = "SELECT * FROM [cus_categories]"
        sqlConn.Open()
        Dim sr As SQLiteDataReader = sqlCmd.ExecuteReader()
        Do While sr.Read()
            Dim cusitem As New StudyCategoryItemSQL()
            cusitem.CategoryId = CType(sr("id"), Long)
            cusitem.Name = sr("name").ToString
            cusitem.OrderSeed = CType(sr("order_seed"), Integer)
            SqlReadCustomizeBaseItem(cusitem, sr)
            reList.Add(cusitem)
        Loop
        sr.Close() : sqlConn.Close()
        Return reList
    End Function

    ''' <summary>
    ''' Renumbers the cached categories 0, 1, 2 and so on in their current list order and saves each
    ''' one inside a single transaction. It reads the field directly, so StudyCategory must have
    ''' been read, and the cache reordered as desired, before this is called.
    ''' </summary>
    Public Sub UpdateCategoryOrderSeed()
        sqlConn.Open()
        SqlExecuteNonQuery("BEGIN;", sqlConn)
        For i As Integer = 0 To _studyListCategory.Count - 1
            _studyListCategory(i).OrderSeed = i
            SqlSaveCategoryItem(_studyListCategory(i), False)
        Next
        SqlExecuteNonQuery("END;", sqlConn)
        sqlConn.Close()
    End Sub

    ''' <summary>
    ''' Refuses to remove the only remaining category and returns False after a message. Otherwise
    ''' it tombstones and saves the matching category, drops it from the cache, moves the default to
    ''' the first remaining category if needed, and tombstones that category's study rows. An id
    ''' that matches nothing still returns True.
    ''' </summary>
    Function RemoveCategory(ByVal catId As Long) As Boolean
        If StudyCategory.Count = 1 Then
            MsgBox(FrResource.GetText("FrmCat.DelInfo2"), MsgBoxStyle.Information, "西班牙语助手  ")
            Return False
        End If
        For Each item As StudyCategoryItemSQL In StudyCategory
            If item.CategoryId = catId Then
                item.Tombstone = True
                item.Update()
                SqlSaveCategoryItem(item, True)
                ' The loop exits immediately after Remove, because continuing a For Each over a
                ' list that has just changed would throw.
                StudyCategory.Remove(item)
                If CurrentDefaultStudyCategory = item.CategoryId Then CurrentDefaultStudyCategory = StudyCategory(0).CategoryId
                RemoveStudyCategoryContent(catId)
                Exit For
            End If
        Next
        Return True
    End Function

    Private Sub RemoveStudyCategoryContent(ByVal catId As Long)
        Dim sqlCmd As SQLiteCommand = sqlConn.CreateCommand()
        sqlCmd.CommandText = "UPDATE [cus_studyrate] SET  deleted = 1, local_update = 1, local_timestamp = @local_timestamp  WHERE category_tag = @category"
        sqlCmd.Parameters.AddWithValue("@category", "@" & catId.ToString)
        sqlCmd.Parameters.AddWithValue("@local_timestamp", SyncItemBase.PTimeFromDateTime(Now))
        sqlConn.Open() : sqlCmd.ExecuteNonQuery() : sqlConn.Close()
    End Sub

    Public Function GetStudyItemCount(ByVal catId As Long) As Integer
        Dim cmd As SQLiteCommand = sqlConn.CreateCommand()
        If catId = -1 Then
            cmd.CommandText = "SELECT count(*) FROM [cus_studyrate] WHERE deleted = 0"
        Else
            cmd.CommandText = "SELECT count(*) FROM [cus_studyrate] WHERE deleted = 0 AND (category_tag like @category OR category_tag like @category1)"
            cmd.Parameters.AddWithValue("@category", "%@" & catId.ToString & "@%")
            cmd.Parameters.AddWithValue("@category1", "%@" & catId.ToString)
        End If
        sqlConn.Open()
        Dim reval As Integer = CInt(cmd.ExecuteScalar())
        sqlConn.Close()
        Return reval
    End Function

    ''' <summary>
    ''' Returns False without writing when the item is Nothing or has no word. Otherwise INSERT OR
    ''' REPLACE on the (word, record_type) unique index updates an existing entry in place,
    ''' including clearing its tombstone if the saved item is live.
    ''' </summary>
    Public Function SqlSaveStudyListItem(ByVal item As CustomizeListItemSQL, ByVal newconn As Boolean) As Boolean
        If item Is Nothing OrElse String.IsNullOrEmpty(item.Word) Then Return False
        Dim sqlCmd As SQLiteCommand = sqlConn.CreateCommand()
        sqlCmd.CommandText = "INSERT OR REPLACE INTO [cus_studyrate] (word, record_type, fake_record_id, fake_lib_id,time_stamp, rating, category_tag, deleted, local_update, server_timestamp, local_timestamp) VALUES (@word, @record_type, @fake_record_id, @fake_lib_id, @time_stamp, @rating, @category_tag, @deleted, @local_update, @server_timestamp, @local_timestamp)"
        SqlSaveCustomizeBaseItem(item, sqlCmd)
        sqlCmd.Parameters.AddWithValue("@word", item.Word)
        sqlCmd.Parameters.AddWithValue("@record_type", item.dbidx.RecordType)
        sqlCmd.Parameters.AddWithValue("@fake_record_id", item.dbidx.RecordId)
        sqlCmd.Parameters.AddWithValue("@fake_lib_id", item.dbidx.LibID)
        sqlCmd.Parameters.AddWithValue("@rating", item.Rating)
        sqlCmd.Parameters.AddWithValue("@category_tag", item.CategoryTagLine)
        If newconn Then sqlConn.Open()
        sqlCmd.ExecuteNonQuery()
        If newconn Then sqlConn.Close()
        Return True
    End Function

    ''' <summary>
    ''' Fills the given item from the first live row that matches its word, ignoring case, and its
    ''' record type, and returns True. When no row matches, the item keeps its constructed values
    ''' and False is returned.
    ''' </summary>
    Private Function SqlGetStudyListItem(ByVal cusitem As CustomizeListItemSQL) As Boolean
        Dim sqlCmd As SQLiteCommand = sqlConn.CreateCommand()
        sqlCmd.CommandText = "SELECT * FROM [cus_studyrate] WHERE word = @word COLLATE NOCASE AND record_type = @record_type AND deleted = 0 LIMIT 1"
        sqlCmd.Parameters.AddWithValue("@word", cusitem.dbidx.Word)
        sqlCmd.Parameters.AddWithValue("@record_type", cusitem.dbidx.RecordType)
        sqlConn.Open()
        Dim sr As SQLiteDataReader = sqlCmd.ExecuteReader()
        If sr.Read() Then
            cusitem.dbidx.RecordType = CType(sr("record_type"), FrDataBase.DBEnums.RecordItem_TYPE)
            ' The reader returns Object, and these assignments depend on Visual Basic's implicit
            ' conversion to the index field types.
            cusitem.dbidx.RecordId = sr("fake_record_id")
            cusitem.dbidx.LibID = sr("fake_lib_id")
            cusitem.Rating = sr("rating")
            cusitem.CategoryTagLine = sr("category_tag").ToString
            SqlReadCustomizeBaseItem(cusitem, sr)
            sr.Close() : sqlConn.Close()
            Return True
        End If
        sr.Close() : sqlConn.Close()
        Return False
    End Function

    ''' <summary>
    ''' Returns 0 for a Nothing index or when no live study row exists. 0 is also the rating that
    ''' UpdateStudyListRating treats as removal.
    ''' </summary>
    Public Function SqlGetStudyListItemRating(ByVal dbidx As FrDataBase.DBIndex) As Integer
        If dbidx Is Nothing Then Return 0
        Dim sqlCmd As SQLiteCommand = sqlConn.CreateCommand()
        sqlCmd.CommandText = "SELECT rating FROM [cus_studyrate] WHERE word = @word COLLATE NOCASE AND record_type = @record_type AND deleted = 0 LIMIT 1"
        sqlCmd.Parameters.AddWithValue("@word", dbidx.Word)
        sqlCmd.Parameters.AddWithValue("@record_type", dbidx.RecordType)
        sqlConn.Open()
        Dim sr As SQLiteDataReader = sqlCmd.ExecuteReader()
        Dim reval As Integer = 0
        If sr.Read() Then reval = sr("rating")
        sr.Close() : sqlConn.Close()
        Return reval
    End Function

    Public Function AddStudyList(ByVal item As CustomizeListItemSQL) As Boolean
        item.Update()
        SqlSaveStudyListItem(item, True)
        Return True
    End Function

    ''' <summary>
    ''' Builds an item in exactly one category with the given rating and saves it. Because the save
    ''' replaces by (word, record_type), any earlier categories and rating for that entry are
    ''' overwritten.
    ''' </summary>
    Public Function AddStudyListItem(ByVal dbIdx As FrDataBase.DBIndex, ByVal rating As Integer, ByVal categoryid As Long) As Boolean
        Dim item As New CustomizeListItemSQL(dbIdx)
        item.Rating = rating
        item.CategoryTag.Clear()
        item.CategoryTag.Add(categoryid)
        item.Update()
        SqlSaveStudyListItem(item, True)
        Return True
    End Function

    ''' <summary>
    ''' A rating of 0 tombstones the entry. Any other rating updates an existing live entry and
    ''' keeps its categories, or adds a new entry in the default category and shows a balloon. The
    ''' HTML control is updated in every case where one is given.
    ''' </summary>
    Public Function UpdateStudyListRating(ByVal dbIdx As FrDataBase.DBIndex, ByVal rating As Integer, ByVal htmlCtrl As Html.HtmlControl, ByVal myNotifyIcon As NotifyIcon) As Boolean
        If rating = 0 Then
            SqlDeleteStudyListItem(dbIdx)
            If Not htmlCtrl Is Nothing Then htmlCtrl.SetStudyRating(rating)
            Return True
        End If
        Dim item As New CustomizeListItemSQL(dbIdx)
        If SqlGetStudyListItem(item) Then
            item.Rating = rating
            item.Update()
            SqlSaveStudyListItem(item, True)
        Else
            AddStudyListItem(dbIdx, rating, CurrentDefaultStudyCategory)
            ' Me(CurrentDefaultStudyCategory) goes through the default property StudyListCount, so
            ' the balloon shows the number of items in the default category after the add.
            ' myNotifyIcon is used only on this path.
            myNotifyIcon.ShowBalloonTip(5000, FrResource.GetText("FrmMain.Ballon.StudyTitle"), String.Format(FrResource.GetText("FrmMain.Ballon.Study"), dbIdx.Word, Me(CurrentDefaultStudyCategory).ToString), ToolTipIcon.Info)
        End If
        If Not htmlCtrl Is Nothing Then htmlCtrl.SetStudyRating(rating)
        Return True
    End Function

    ''' <summary>
    ''' As the default property, this lets Me(id) return the study item count for a category id,
    ''' with -1 meaning all categories.
    ''' </summary>
    Default Public ReadOnly Property StudyListCount(ByVal categoryid As Long) As Integer
        Get
            Return GetStudyItemCount(categoryid)
        End Get
    End Property

    ''' <summary>
    ''' Reads fresh from the table on every call; nothing is cached. Rows without a category tag are
    ''' left out in both modes, and rows with an empty word are skipped.
    ''' </summary>
    Public ReadOnly Property StudyList(ByVal updateOnly As Boolean) As List(Of CustomizeListItemSQL)
        Get
            Dim sqlCmd As SQLiteCommand = sqlConn.CreateCommand()
            sqlCmd.CommandText = "SELECT * FROM [cus_studyrate] WHERE deleted = 0 AND category_tag is not NULL"
            ' The changed items include removals, which are sent as tombstones.
            If updateOnly Then sqlCmd.CommandText = "SELECT * FROM [cus_studyrate] WHERE category_tag is not NULL AND local_update = 1"
            ' Both query forms get the same word ordering.
            sqlCmd.CommandText &= " ORDER BY word"
            sqlConn.Open()
            Dim sr As SQLiteDataReader = sqlCmd.ExecuteReader()
            Dim reList As New List(Of CustomizeListItemSQL)
            Do While sr.Read()
                Dim cusitem As New CustomizeListItemSQL()
                cusitem.dbidx.Word = sr("word").ToString
                If Not String.IsNullOrEmpty(cusitem.dbidx.Word) Then
                    cusitem.dbidx.RecordType = CType(sr("record_type"), FrDataBase.DBEnums.RecordItem_TYPE)
                    cusitem.dbidx.RecordId = sr("fake_record_id")
                    cusitem.dbidx.LibID = sr("fake_lib_id")
                    cusitem.Rating = sr("rating")
                    cusitem.CategoryTagLine = sr("category_tag").ToString
                    SqlReadCustomizeBaseItem(cusitem, sr)
                    reList.Add(cusitem)
                End If
            Loop
            sr.Close() : sqlConn.Close()
            Return reList
        End Get
    End Property

    ''' <summary>
    ''' The highlight column holds Base64 of UTF-8 text. A NULL column reads as an empty string,
    ''' which decodes to an empty HighlightLine. The legacy highlight is kept as the raw stored
    ''' text.
    ''' </summary>
    Private Sub SqlReadAnnoItem(ByVal sr As SQLiteDataReader, ByRef cusitem As CustomizeListItemSQL)
        cusitem.dbidx.Word = sr("word").ToString
        cusitem.dbidx.RecordType = CType(sr("record_type"), FrDataBase.DBEnums.RecordItem_TYPE)
        cusitem.dbidx.RecordId = sr("fake_record_id")
        cusitem.dbidx.LibID = sr("fake_lib_id")
        cusitem.Note = sr("note").ToString
        cusitem.HighlightLine = Text.Encoding.UTF8.GetString(Convert.FromBase64String(sr("highlight").ToString()))
        cusitem.LegacyHighlight = sr("legacy_highlight").ToString()
        cusitem.Tombstone = CBool(sr("deleted"))
        cusitem.ItemAddtime = SyncItemBase.DateTimeFromPTime(PTimeText(sr, "time_stamp"))
        cusitem.LocalTimestamp = SyncItemBase.DateTimeFromPTime(PTimeText(sr, "local_timestamp"))
        cusitem.ServerTimestamp = SyncItemBase.DateTimeFromPTime(PTimeText(sr, "server_timestamp"))
    End Sub

    ''' <summary>
    ''' Writes the whole annotation row keyed on (word, record_type). An empty HighlightLine is
    ''' stored as NULL; otherwise it is stored as Base64 of its UTF-8 bytes, so "ab" becomes "YWI=".
    ''' SqlReadAnnoItem reverses this encoding.
    ''' </summary>
    Public Function SqlSaveAnnoListItem(ByVal item As CustomizeListItemSQL, ByVal newconn As Boolean) As Boolean
        Dim sqlCmd As SQLiteCommand = sqlConn.CreateCommand()
        sqlCmd.CommandText = "INSERT OR REPLACE INTO [cus_annotation] (word, record_type, fake_record_id, fake_lib_id,time_stamp, highlight,legacy_highlight, note, deleted, local_update, server_timestamp, local_timestamp) VALUES (@word, @record_type, @fake_record_id, @fake_lib_id, @time_stamp, @highlight, @legacy_highlight, @note, @deleted, @local_update, @server_timestamp, @local_timestamp); "
        SqlSaveCustomizeBaseItem(item, sqlCmd)
        sqlCmd.Parameters.AddWithValue("@word", item.Word)
        sqlCmd.Parameters.AddWithValue("@record_type", item.dbidx.RecordType)
        sqlCmd.Parameters.AddWithValue("@fake_record_id", item.dbidx.RecordId)
        sqlCmd.Parameters.AddWithValue("@fake_lib_id", item.dbidx.LibID)
        sqlCmd.Parameters.AddWithValue("@note", item.Note)
        sqlCmd.Parameters.AddWithValue("@legacy_highlight", item.LegacyHighlight)
        If String.IsNullOrEmpty(item.HighlightLine) Then
            sqlCmd.Parameters.AddWithValue("@highlight", Nothing)
        Else
            sqlCmd.Parameters.AddWithValue("@highlight", Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(item.HighlightLine)))
        End If

        If newconn Then sqlConn.Open()
        sqlCmd.ExecuteNonQuery()
        If newconn Then sqlConn.Close()
        Return True
    End Function

    ''' <summary>
    ''' Same lookup rules as SqlGetStudyListItem: the word is matched ignoring case, the record type
    ''' must match, and only live rows count. On a miss the item is left unchanged and False is
    ''' returned.
    ''' </summary>
    Public Function SqlGetAnnoListItem(ByVal cusitem As CustomizeListItemSQL) As Boolean
        Dim sqlCmd As SQLiteCommand = sqlConn.CreateCommand()
        sqlCmd.CommandText = "SELECT * FROM [cus_annotation] WHERE word = @word COLLATE NOCASE AND record_type = @record_type AND deleted = 0 LIMIT 1"
        sqlCmd.Parameters.AddWithValue("@word", cusitem.dbidx.Word)
        sqlCmd.Parameters.AddWithValue("@record_type", cusitem.dbidx.RecordType)
        sqlConn.Open()
        Dim sr As SQLiteDataReader = sqlCmd.ExecuteReader()
        If sr.Read() Then
            Me.SqlReadAnnoItem(sr, cusitem)
            sr.Close() : sqlConn.Close()
            Return True
        End If
        sr.Close() : sqlConn.Close()
        Return False
    End Function

    ''' <summary>
    ''' Loads any existing annotation first, so the dialog opens with the current note, and saving
    ''' the whole row keeps the highlights. If no annotation exists, the item keeps its constructed
    ''' values and a new row is written. Nothing is saved unless the dialog returns OK.
    ''' </summary>
    Public Sub AddNote(ByVal dbIdx As FrDataBase.DBIndex)
        Dim item As New CustomizeListItemSQL(dbIdx)
        Me.SqlGetAnnoListItem(item)
        Dim dlg As New frmAnnoAdd(item.Note, item.Word)
        If dlg.ShowDialog = DialogResult.OK Then
            item.Note = dlg.myAnnoText
            item.Update()
            Me.SqlSaveAnnoListItem(item, True)
        End If
    End Sub

    ''' <summary>
    ''' Does nothing when no live annotation exists. A stored legacy highlight is converted once by
    ''' the HTML control, and the row is saved with the legacy field cleared, so later calls skip
    ''' the conversion. After that, the current highlights are restored in the page.
    ''' </summary>
    Public Sub ShowAnno(ByVal dbidx As FrDataBase.DBIndex, ByVal htmlControl As Html.HtmlControl)
        Dim cusitem As New CustomizeListItemSQL(dbidx)
        If Not Me.SqlGetAnnoListItem(cusitem) Then Exit Sub
        If Not String.IsNullOrEmpty(cusitem.Note) Then htmlControl.SetNote(cusitem.Note)
        If Not String.IsNullOrEmpty(cusitem.LegacyHighlight) Then
            cusitem.HighlightLine = htmlControl.ConvertLegacyHighlight(cusitem.LegacyHighlight)
            cusitem.LegacyHighlight = Nothing
            cusitem.Update()
            Me.SqlSaveAnnoListItem(cusitem, True)
        End If
        htmlControl.RestoreHighLight(cusitem.HighlightLine)
    End Sub

    ''' <summary>
    ''' Appends one highlight to the stored line with "$" between entries, so "h1" followed by "h2"
    ''' is stored as "h1$h2". An empty argument is ignored. When no annotation exists yet, a new one
    ''' is started.
    ''' </summary>
    Public Sub AddHighLight(ByVal dbIdx As FrDataBase.DBIndex, ByVal highlightLine As String)
        If String.IsNullOrEmpty(highlightLine) Then Exit Sub
        Dim cusrecord As New CustomizeListItemSQL(dbIdx)
        Me.SqlGetAnnoListItem(cusrecord)
        If Not String.IsNullOrEmpty(cusrecord.HighlightLine) Then
            cusrecord.HighlightLine &= "$"
        End If
        cusrecord.HighlightLine &= highlightLine
        cusrecord.Update()
        Me.SqlSaveAnnoListItem(cusrecord, True)
    End Sub

    ''' <summary>
    ''' Clears every highlight for the entry and the page. When no note remains, the row is saved as
    ''' a tombstone, so it drops out of AnnoList. Returns False when there is no live annotation.
    ''' </summary>
    Public Function RemoveAnnoHighlight(ByVal dbidx As FrDataBase.DBIndex, ByVal htmlCtrl As Html.HtmlControl) As Boolean
        Dim cusrecord As New CustomizeListItemSQL(dbidx)
        If Not Me.SqlGetAnnoListItem(cusrecord) Then Return False
        cusrecord.HighlightLine = Nothing
        cusrecord.Update()
        If String.IsNullOrEmpty(cusrecord.Note) Then cusrecord.Tombstone = True
        Me.SqlSaveAnnoListItem(cusrecord, True)
        htmlCtrl.ExecScript("clearAllHighlight();")
        Return True
    End Function

    ''' <summary>
    ''' Tombstones every annotation row matching the word, in any letter case, and the record type.
    ''' The note and highlight are cleared, and time_stamp is set to now.
    ''' </summary>
    Public Sub RemoveAnnoListItem(ByVal dbidx As FrDataBase.DBIndex)
        Dim sqlCmd As SQLiteCommand = sqlConn.CreateCommand()
        sqlCmd.CommandText = "UPDATE [cus_annotation] SET deleted = 1, time_stamp = @time_stamp, note = null, highlight = null WHERE word = @word COLLATE NOCASE AND record_type = @record_type"
        sqlCmd.Parameters.AddWithValue("@word", dbidx.Word)
        sqlCmd.Parameters.AddWithValue("@record_type", dbidx.RecordType)
        sqlCmd.Parameters.AddWithValue("@time_stamp", SyncItemBase.PTimeFromDateTime(Now))
        sqlConn.Open() : sqlCmd.ExecuteNonQuery() : sqlConn.Close()
    End Sub

    ''' <summary>
    ''' Same modes as StudyList: live rows by default, or every row with local_update set,
    ''' tombstones included, when updateOnly is True. Both are sorted by word, and rows with an
    ''' empty word are dropped.
    ''' </summary>
    Public ReadOnly Property AnnoList(ByVal updateOnly As Boolean) As List(Of CustomizeListItemSQL)
        Get
            Dim sqlCmd As SQLiteCommand = sqlConn.CreateCommand
            sqlCmd.CommandText = "SELECT * FROM [cus_annotation] WHERE deleted = 0"
            If updateOnly Then sqlCmd.CommandText = "SELECT * FROM [cus_annotation] WHERE local_update = 1"
            sqlCmd.CommandText &= " ORDER BY word"
            sqlConn.Open()
            Dim sr As SQLiteDataReader = sqlCmd.ExecuteReader()
            Dim reList As New List(Of CustomizeListItemSQL)
            Do While sr.Read()
                Dim cusitem As New CustomizeListItemSQL()
                Me.SqlReadAnnoItem(sr, cusitem)
                If Not String.IsNullOrEmpty(cusitem.Word) Then reList.Add(cusitem)
            Loop
            sr.Close() : sqlConn.Close()
            Return reList
        End Get
    End Property

    ''' <summary>
    ''' Custom words are keyed on the word alone through the unique index, so adding a word that
    ''' already exists replaces its explanation and revives it if it was tombstoned.
    ''' </summary>
    Public Sub AddCusWord(ByVal word As String, ByVal exp As String)
        Dim item As New CustomizeListItemSQL(FrDataBase.DBEnums.RecordItem_TYPE.CUSTOMDIC_Item)
        item.Word = word
        item.userExp = exp
        item.Update()
        SqlSaveCustomWordItem(item, True)
    End Sub

    Private Sub SqlReadCusItem(ByVal sr As SQLiteDataReader, ByVal cusitem As CustomizeListItemSQL)
        cusitem.dbidx.Word = sr("word").ToString()
        cusitem.userExp = sr("exp").ToString()
        ' The cus_cusword table has no record_type column, so every custom word is given the
        ' custom dictionary type when it is read.
        cusitem.dbidx.RecordType = FrDataBase.DBEnums.RecordItem_TYPE.CUSTOMDIC_Item
        cusitem.Tombstone = CBool(sr("deleted"))
        cusitem.ItemAddtime = SyncItemBase.DateTimeFromPTime(PTimeText(sr, "time_stamp"))
        cusitem.LocalTimestamp = SyncItemBase.DateTimeFromPTime(PTimeText(sr, "local_timestamp"))
        cusitem.ServerTimestamp = SyncItemBase.DateTimeFromPTime(PTimeText(sr, "server_timestamp"))
    End Sub

    ''' <summary>
    ''' Writes the row with INSERT OR REPLACE keyed on the word. The newconn rules are the same as
    ''' for the other save methods.
    ''' </summary>
    Public Function SqlSaveCustomWordItem(ByVal item As CustomizeListItemSQL, ByVal newconn As Boolean) As Boolean
        Dim sqlCmd As SQLiteCommand = sqlConn.CreateCommand()
        sqlCmd.CommandText = "INSERT OR REPLACE INTO [cus_cusword] (word, exp, time_stamp, deleted, local_update, server_timestamp, local_timestamp) VALUES (@word, @exp, @time_stamp, @deleted, @local_update, @server_timestamp, @local_timestamp); "
        SqlSaveCustomizeBaseItem(item, sqlCmd)
        sqlCmd.Parameters.AddWithValue("@word", item.Word)
        sqlCmd.Parameters.AddWithValue("@exp", item.userExp)
        If newconn Then sqlConn.Open()
        sqlCmd.ExecuteNonQuery()
        If newconn Then sqlConn.Close()
        Return True
    End Function

    Public Function SqlGetCustomWordItem(ByVal cusitem As CustomizeListItemSQL) As Boolean
        Dim sqlCmd As SQLiteCommand = sqlConn.CreateCommand()
        sqlCmd.CommandText = "SELECT * FROM [cus_cusword] WHERE word = @word COLLATE NOCASE AND deleted = 0 LIMIT 1"
        sqlCmd.Parameters.AddWithValue("@word", cusitem.dbidx.Word)
        sqlConn.Open()
        Dim sr As SQLiteDataReader = sqlCmd.ExecuteReader()
        If sr.Read() Then
            SqlReadCusItem(sr, cusitem)
            sr.Close() : sqlConn.Close()
            Return True
        End If
        sr.Close() : sqlConn.Close()
        Return False
    End Function

    ''' <summary>
    ''' Same modes as AnnoList, except that no ORDER BY is added, so rows come back in the order
    ''' SQLite returns them.
    ''' </summary>
    Public ReadOnly Property CusWordList(ByVal updateOnly As Boolean) As List(Of CustomizeListItemSQL)
        Get
            Dim cmd As SQLiteCommand = sqlConn.CreateCommand
            cmd.CommandText = "SELECT * FROM [cus_cusword] WHERE deleted = 0"
            If updateOnly Then cmd.CommandText = "SELECT * FROM [cus_cusword] WHERE local_update = 1"
            sqlConn.Open()
            Dim sr As SQLiteDataReader = cmd.ExecuteReader()
            Dim reList As New List(Of CustomizeListItemSQL)
            Do While sr.Read()
                Dim cusitem As New CustomizeListItemSQL()
                SqlReadCusItem(sr, cusitem)
                If Not String.IsNullOrEmpty(cusitem.Word) Then reList.Add(cusitem)
            Loop
            sr.Close() : sqlConn.Close()
            Return reList
        End Get
    End Property

    ''' <summary>
    ''' Returns the explanation of the first live custom word matching in any letter case, or
    ''' Nothing when there is none.
    ''' </summary>
    Public Function GetCusWordExp(ByVal word As String) As String
        Dim cmd As SQLiteCommand = sqlConn.CreateCommand
        cmd.CommandText = "SELECT exp FROM [cus_cusword] WHERE word = @word COLLATE NOCASE AND deleted = 0 LIMIT 1"
        cmd.Parameters.AddWithValue("@word", word)
        sqlConn.Open()
        Dim reval As Object = cmd.ExecuteScalar()
        sqlConn.Close()
        If reval IsNot Nothing Then Return reval.ToString()
        Return Nothing
    End Function

    ''' <summary>
    ''' An empty list is returned when no live custom word matches the range test.
    ''' </summary>
    Public Function GetCusWordList(ByVal startword As String, ByVal endword As String) As List(Of String)
        Dim cmd As SQLiteCommand = sqlConn.CreateCommand
        cmd.CommandText = "SELECT word FROM [cus_cusword] WHERE word >= @startword AND  word <= @endword COLLATE NOCASE AND deleted = 0 LIMIT 1"
        cmd.Parameters.AddWithValue("@startword", startword)
        cmd.Parameters.AddWithValue("@endword", endword)
        sqlConn.Open()
        Dim sr As SQLiteDataReader = cmd.ExecuteReader()
        Dim reList As New List(Of String)
        Do While sr.Read()
            reList.Add(sr("word").ToString())
        Loop
        sr.Close() : sqlConn.Close()
        Return reList
    End Function

    ''' <summary>
    ''' Sets only the deleted flag on every row matching the word in any letter case. The row is
    ''' kept, so a later AddCusWord for the same word replaces it.
    ''' </summary>
    Public Sub RemoveCuswordItem(ByVal word As String)
        Dim sqliteCmd As SQLiteCommand = sqlConn.CreateCommand()
        sqliteCmd.CommandText = "UPDATE [cus_cusword] SET deleted = 1 WHERE word = @word COLLATE NOCASE"
        sqliteCmd.Parameters.AddWithValue("@word", word)
        sqlConn.Open() : sqliteCmd.ExecuteNonQuery() : sqlConn.Close()
    End Sub

    ''' <summary>
    ''' Loaded on first access with at most 200 rows, newest first. After that it lives in memory,
    ''' AddHistory changes it, and SaveLists writes it back as a whole.
    ''' </summary>
    Private _historyList As List(Of CustomizeListItemSQL)
    Public ReadOnly Property HisList() As List(Of CustomizeListItemSQL)
        Get
            If _historyList Is Nothing Then Call SqlGetHistoryList()
            Return _historyList
        End Get
    End Property
    ''' <summary>
    ''' Position of the current entry in HisList. AddHistory discards every entry before this index
    ''' and then resets it to 0.
    ''' </summary>
    Public currentHisIdx As Integer

    ''' <summary>
    ''' Ignores a Nothing index and a repeat of the newest entry, compared by UniqueKey. For
    ''' example, with HisList [C, B, A] and currentHisIdx 1, adding D removes C, then inserts D at
    ''' the front, giving [D, B, A] with the index back at 0. The change stays in memory until
    ''' SaveLists.
    ''' </summary>
    Public Sub AddHistory(ByVal dbIdx As FrDataBase.DBIndex)
        If dbIdx Is Nothing Then Exit Sub
        If HisList.Count > 0 AndAlso HisList.Item(0).dbidx.UniqueKey = dbIdx.UniqueKey Then Exit Sub
        Dim cusitem As New CustomizeListItemSQL
        cusitem.dbidx = dbIdx
        cusitem.ItemAddtime = Now
        If currentHisIdx <> 0 Then
            HisList.RemoveRange(0, currentHisIdx)
        End If
        HisList.Insert(0, cusitem)
        currentHisIdx = 0
    End Sub

    ''' <summary>
    ''' Does nothing if the history was never loaded. Otherwise, inside one transaction, it deletes
    ''' every stored row and inserts the in-memory list in its current order. Each row's time_stamp
    ''' comes from the item's ItemAddtime.
    ''' </summary>
    Private Sub SqlSaveHistoryList(ByRef config As Configuration)
        If _historyList Is Nothing Then Exit Sub
        sqlConn.Open()
        SqlExecuteNonQuery("BEGIN;", sqlConn)
        SqlExecuteNonQuery("DELETE FROM [cus_history]", sqlConn)
        Dim cnt As Integer = 0
        For Each cusitem As CustomizeListItemSQL In _historyList
            Dim sqlCmd As SQLiteCommand = sqlConn.CreateCommand()
            sqlCmd.CommandText = "INSERT OR IGNORE INTO [cus_history] (word, record_type, fake_lib_id, fake_record_id, time_stamp, deleted, local_update, server_timestamp, local_timestamp) VALUES (@word, @record_type, @fake_lib_id, @fake_record_id, @time_stamp, @deleted, @local_update, @server_timestamp, @local_timestamp)"
            SqlSaveCustomizeBaseItem(cusitem, sqlCmd)
            sqlCmd.Parameters.AddWithValue("@word", cusitem.Word)
            sqlCmd.Parameters.AddWithValue("@record_type", cusitem.dbidx.RecordType)
            sqlCmd.Parameters.AddWithValue("@fake_record_id", cusitem.dbidx.RecordId)
            sqlCmd.Parameters.AddWithValue("@fake_lib_id", cusitem.dbidx.LibID)
            sqlCmd.ExecuteNonQuery()
            cnt += 1
        Next
        SqlExecuteNonQuery("END;", sqlConn)
        sqlConn.Close()
    End Sub

    Private Sub SqlGetHistoryList()
        _historyList = New List(Of CustomizeListItemSQL)
        Dim sqlCmd As SQLiteCommand = sqlConn.CreateCommand()
        ' LIMIT 0, 200 keeps the 200 rows with the largest time_stamp. Rows beyond that stay in
        ' the table only until the next SqlSaveHistoryList replaces its contents.
        sqlCmd.CommandText = "SELECT * FROM [cus_history] ORDER BY time_stamp DESC LIMIT 0, 200"
        sqlConn.Open()
        Dim sr As SQLiteDataReader = sqlCmd.ExecuteReader()
        Do While sr.Read()
            Dim cusitem As New CustomizeListItemSQL()
            cusitem.dbidx.Word = sr("word").ToString()
            cusitem.dbidx.RecordType = CType(sr("record_type"), FrDataBase.DBEnums.RecordItem_TYPE)
            cusitem.dbidx.RecordId = sr("fake_record_id")
            cusitem.dbidx.LibID = sr("fake_lib_id")
            cusitem.ItemAddtime = SyncItemBase.DateTimeFromPTime(PTimeText(sr, "time_stamp"))
            _historyList.Add(cusitem)
        Loop
        sr.Close() : sqlConn.Close()
    End Sub

    ''' <summary>
    ''' Replaces a lazily loaded index with the real one from the dictionaries, writing back through
    ''' ByRef; an index that is not lazy is left as it is. Non-negative record types are looked up
    ''' as conjugation entries; dictionary and phrase types reach their branch only when their
    ''' values are below zero; every other type becomes the custom dictionary type.
    ''' </summary>
    Public Shared Sub GetRealDbIdx(ByRef dbidx As FrDataBase.DBIndex, ByVal dicFetch As FrDataBase.DicLibsBase, ByVal cgFetch As FrDataBase.ConjugaisonFetchPC)
        If Not dbidx.LazyLoad Then Exit Sub
        If dbidx.RecordType > -1 Then '动词变位
            Dim dbidx_real As FrDataBase.DBIndex = cgFetch.GetCGIdx(dbidx.RecordId)
            ' If the entry stored under RecordId now has a different word, the word is searched
            ' instead, and the stored record type is kept on the result. If that search finds
            ' nothing, the caller's index is left unchanged.
            If FrDataBase.IndexOprt.MyCompare(dbidx.Word, dbidx_real.Word) <> 0 Then
                Dim oldRecordType As Integer = dbidx.RecordType
                Dim cgIdx As FrDataBase.DBIndex = cgFetch.FindCG(dbidx.Word)
                If cgIdx Is Nothing Then Exit Sub
                dbidx = cgIdx : dbidx.RecordType = oldRecordType
            Else
                dbidx_real.RecordType = dbidx.RecordType
                dbidx = dbidx_real.GetClone()
            End If
        ElseIf (dbidx.RecordType = FrDataBase.DBEnums.RecordItem_TYPE.DIC_Item OrElse dbidx.RecordType = FrDataBase.DBEnums.RecordItem_TYPE.Phrase_Item) Then
            Dim dbidx_real As FrDataBase.DBIndex = dicFetch.GetDicIdx(dbidx.RecordId, dbidx.LibID)
            ' The same check for dictionary entries, which also use the library id. dbidx is
            ' replaced only when the lookup by word in the main database reports success.
            If FrDataBase.IndexOprt.MyCompare(dbidx_real.Word, dbidx.Word) <> 0 Then
                If dicFetch.MainDataBase.GetDicIdx(dbidx.Word, False, dbidx_real) Then dbidx = dbidx_real
            Else
                dbidx_real.RecordType = dbidx.RecordType
                dbidx = dbidx_real
            End If
        Else
            dbidx.RecordType = FrDataBase.DBEnums.RecordItem_TYPE.CUSTOMDIC_Item
        End If
    End Sub

#Region "Manage History List"

    Public Sub GenerateStartupList(ByRef config As Configuration)
        Dim historyList As String
        Dim studyLine As String

        Dim i As Integer
        For i = 0 To Math.Min(HisList.Count - 1, 5)
            historyList += "<a href=""dic://" & HisList(i).Word & """>" & HisList(i).Word & "</a>&nbsp;&nbsp;"
        Next

        ' A string that is still Nothing compares equal to Nothing, so an empty history yields the
        ' "(NUL)" placeholder instead of the labelled list.
        If historyList = Nothing Then
            historyList = "(NUL)"
        Else
            historyList = "历史记录：" + historyList
        End If

        config.System_Startup_HisList = historyList
        config.System_Startup_StudyList = studyLine
    End Sub

    Public Enum CustomizeListType
        StudyList = 0
        AnnoList = 1
        HistoryList = 2
        CustomWordsList = 3
    End Enum

    ''' <summary>
    ''' Returns a sorted copy without tombstones. SortType 0 sorts by date, 1 alphabetically, and
    ''' any other value by rating. For a rating sort of a list other than the study list, each
    ''' item's study rating is looked up first so the comparer has values to work with. The history
    ''' list comes from the cache, so its shared items receive those ratings.
    ''' </summary>
    Public Function GetSortedList(ByVal listType As CustomizeListType, ByVal SortType As Integer) As List(Of CustomizeListItemSQL)
        Dim inComparer As IComparer(Of CustomizeListItemSQL)
        Select Case SortType
            Case 0 : inComparer = New ListDateIComparable()
            Case 1 : inComparer = New ListAlphaIComparable()
            Case Else : inComparer = New ListRatingIComparable()
        End Select
        Dim tmpList As List(Of CustomizeListItemSQL)
        Select Case listType
            Case CustomizeListType.StudyList : tmpList = Me.StudyList(False)
            Case CustomizeListType.AnnoList : tmpList = Me.AnnoList(False)
            Case CustomizeListType.HistoryList : tmpList = Me.HisList
            Case CustomizeListType.CustomWordsList : tmpList = Me.CusWordList(False)
        End Select
        Dim newList As New List(Of CustomizeListItemSQL)
        For Each item As CustomizeListItemSQL In tmpList
            If Not item.Tombstone Then
                If listType <> CustomizeListType.StudyList AndAlso SortType = 2 Then item.Rating = Me.SqlGetStudyListItemRating(item.dbidx)
                newList.Add(item)
            End If
        Next
        newList.Sort(inComparer)
        Return newList
    End Function

#End Region

#Region "Backup/Restore"

    ''' <summary>
    ''' 导入之前的文件
    ''' </summary>
    ''' <param name="mLoc">文件路径</param>
    ''' <returns>执行状况</returns>
    Public Function PerformRestore(ByVal mLoc As String) As Boolean
        ' Opening and parsing the file happen before the Try, so an unreadable or malformed file
        ' raises an exception to the caller instead of showing the error message.
        Dim fs As New IO.FileStream(mLoc, IO.FileMode.Open, IO.FileAccess.Read)
        If fs Is Nothing Then Exit Function

        Dim myXMLDoc As New Xml.XmlDocument
        ' With no resolver, external DTDs and entities are not fetched while the document loads.
        myXMLDoc.XmlResolver = Nothing
        myXMLDoc.Load(fs)
        fs.Close()
        ' The version is the first attribute of the first Peldatia_Backup element. PerformBackup
        ' writes BackupFileVersion as the only attribute. Versions other than "1.0" and "2.0"
        ' import categories but no list items.
        Dim version As String = myXMLDoc.GetElementsByTagName("Peldatia_Backup")(0).Attributes(0).Value
        Dim ImportSuccess As Boolean = False

        ' Categories are imported first, then study items, annotations and custom words, all
        ' inside one transaction. The Finally block ends the transaction after an error too, which
        ' commits the rows written before the failure. The main form is closed only after a
        ' complete import.
        Try
            Me.SqlBeginTransaction()
            Me.GetStudyCategoryLegacy(myXMLDoc, version)
            Me.GetStudyListLegacy(myXMLDoc, version)
            Me.GetAnnoListLegacy(myXMLDoc, version)
            Me.GetCusWordLegacy(myXMLDoc, version)
            MsgBox("文件恢复成功，请重新启动软件以使导入的内容生效。", MsgBoxStyle.Information, "西班牙语助手  ")
            ImportSuccess = True
        Catch ex As Exception
            MsgBox("恢复数据时出现错误" & vbCrLf & ex.ToString(), MsgBoxStyle.Exclamation)
        Finally
            Me.SqlEndTransaction()
        End Try

        If ImportSuccess Then SystemCtrl.CloseMainForm()
        Return ImportSuccess
    End Function

    ''' <summary>
    ''' 备份全部内容。
    ''' </summary>
    Public Function PerformBackup(ByVal mLoc As String) As Boolean
        ' Builds a version 2.0 document with four empty sections and fills each one from the
        ' current live data. Any failure is shown in the error reporter dialog and the function
        ' returns False.
        Try
            Dim XMLDoc As New Xml.XmlDocument
            XMLDoc.LoadXml("<?xml version=""1.0"" encoding=""utf-8"" standalone=""yes""?><Peldatia_Backup BackupFileVersion=""2.0""><StudyLists></StudyLists><Annotations></Annotations><CustomWords></CustomWords><StudyCategory></StudyCategory></Peldatia_Backup>")
            Me.SetStudyCategoryLegacy(XMLDoc)
            SetStudyListLegacy(XMLDoc)
            SetAnnoListLegacy(XMLDoc)
            SetCusWordListLegacy(XMLDoc)
            ' FileMode.Create overwrites an existing file at the target path.
            Dim writer As New IO.StreamWriter(New IO.FileStream(mLoc, IO.FileMode.Create))
            writer.WriteLine(XMLDoc.OuterXml)
            writer.Close()
            Return True
        Catch ex As Exception
            Dim dlg As New frmErrorReporter("备份文件出错：" & ex.ToString())
            dlg.ShowDialog()
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Reads each CategoryItem. A negative CreateDate marks the category as deleted, and its
    ''' absolute value is used as a UTC file time; for example, "-130000000000000000" gives a
    ''' tombstone dated from 130000000000000000. AddTimeP, when present, replaces that date, and a
    ''' deleted attribute replaces the tombstone flag. Saves use newconn = False, so a transaction
    ''' must be open, as both callers ensure.
    ''' </summary>
    Private Sub GetStudyCategoryLegacy(ByVal doc As Xml.XmlDocument, ByVal doc_ver As String)
        Dim categoryItems As Xml.XmlNodeList = doc.SelectNodes("/Peldatia_Backup/StudyCategory/CategoryItem")
        For Each categoryItem As Xml.XmlNode In categoryItems
            Dim reItem As New StudyCategoryItemSQL()
            With reItem
                .Name = categoryItem.Attributes.GetNamedItem("Name").Value
                .CategoryId = Convert.ToInt64(categoryItem.Attributes.GetNamedItem("Id").Value)
                If Not categoryItem.Attributes.GetNamedItem("CreateDate") Is Nothing Then
                    Dim createdate As Long = Convert.ToInt64(categoryItem.Attributes.GetNamedItem("CreateDate").Value)
                    If createdate < 0 Then
                        .Tombstone = True
                        createdate = -createdate
                    End If
                    .ItemAddtime = DateTime.FromFileTimeUtc(createdate)
                End If
                If Not categoryItem.Attributes.GetNamedItem("AddTimeP") Is Nothing Then
                    .ItemAddtime = SyncItemBase.DateTimeFromPTime(categoryItem.Attributes.GetNamedItem("AddTimeP").Value)
                End If
                If Not categoryItem.Attributes.GetNamedItem("deleted") Is Nothing Then
                    .Tombstone = CBool(categoryItem.Attributes.GetNamedItem("deleted").Value)
                End If
            End With
            reItem.Update()
            ' The server timestamp is set to one day after the current time before each imported
            ' category is saved.
            reItem.ServerTimestamp = Now + New TimeSpan(24, 0, 0)
            Me.SqlSaveCategoryItem(reItem, False)
        Next
        Dim sysDefaultCategoryName As Xml.XmlNode = doc.SelectSingleNode("/Peldatia_Backup/StudyCategory/@DefaultCategory")
        ' The setter sees that the connection is open and reuses it, so setting the default here
        ' does not break the surrounding transaction.
        If Not sysDefaultCategoryName Is Nothing Then Me.CurrentDefaultStudyCategory = CLng(sysDefaultCategoryName.Value)
        ' Clearing the cache makes the next StudyCategory read load the imported categories.
        Me._studyListCategory = Nothing
    End Sub

    ''' <summary>
    ''' Version "1.0" items carry word, id, iscg, whichcg and addtime attributes and are saved with
    ''' rating 1 and a lazily loaded index. Version "2.0" items are parsed by ReadXMLItemLegacy and
    ''' their rating is clamped to the range 1 to 5, so 0 becomes 1 and 7 becomes 5. Any other
    ''' version imports nothing.
    ''' </summary>
    Private Function GetStudyListLegacy(ByVal doc As Xml.XmlDocument, ByVal doc_ver As String) As Boolean
        Select Case doc_ver
            Case "1.0"
                Dim listItems As Xml.XmlNodeList = doc.SelectNodes("/Peldatia_Backup/StudyLists/StudyListItem")
                For Each listItem As Xml.XmlNode In listItems
                    Dim reItem As New CustomizeListItemSQL()
                    With reItem
                        .Word = listItem.Attributes.GetNamedItem("word").Value
                        .dbidx.RecordId = Convert.ToInt32(listItem.Attributes.GetNamedItem("id").Value)
                        .dbidx.LazyLoad = True
                        .Rating = 1
                        Dim iscg As Boolean = Convert.ToBoolean(listItem.Attributes.GetNamedItem("iscg").Value)
                        If iscg Then
                            .dbidx.RecordType = Convert.ToInt32(listItem.Attributes.GetNamedItem("whichcg").Value)
                        End If
                        ' Convert.ToDateTime parses with the current culture, so the addtime text
                        ' must be in a format that culture accepts, or the exception aborts the
                        ' import.
                        .ItemAddtime = Convert.ToDateTime(listItem.Attributes.GetNamedItem("addtime").Value)
                    End With
                    reItem.ServerTimestamp = Now + New TimeSpan(24, 0, 0)
                    Me.SqlSaveStudyListItem(reItem, False)
                Next
            Case "2.0"
                Dim listItems As Xml.XmlNodeList = doc.SelectNodes("/Peldatia_Backup/StudyLists/CustomizeListItem")
                For Each listItem As Xml.XmlNode In listItems
                    Dim reItem As CustomizeListItemSQL = CustomizeListItemSQL.ReadXMLItemLegacy(listItem, False)
                    If reItem.Rating < 1 Then reItem.Rating = 1
                    If reItem.Rating > 5 Then reItem.Rating = 5
                    Me.SqlSaveStudyListItem(reItem, False)
                Next
        End Select
        Return True
    End Function

    ''' <summary>
    ''' Only version "2.0" backups contain annotations, so "1.0" is accepted but imports nothing.
    ''' </summary>
    Public Function GetAnnoListLegacy(ByVal doc As Xml.XmlDocument, ByVal doc_ver As String) As Boolean
        Select Case doc_ver
            Case "1.0"
            Case "2.0"
                Dim listItems As Xml.XmlNodeList = doc.SelectNodes("/Peldatia_Backup/Annotations/CustomizeListItem")
                For Each listItem As Xml.XmlNode In listItems
                    Dim reItem As CustomizeListItemSQL = CustomizeListItemSQL.ReadXMLItemLegacy(listItem, True)
                    Me.SqlSaveAnnoListItem(reItem, False)
                Next
        End Select
        Return True
    End Function

    ''' <summary>
    ''' As with annotations, custom words are read only from version "2.0" backups.
    ''' </summary>
    Public Function GetCusWordLegacy(ByVal doc As Xml.XmlDocument, ByVal doc_ver As String) As Boolean
        Select Case doc_ver
            Case "1.0"
            Case "2.0"
                Dim listItems As Xml.XmlNodeList = doc.SelectNodes("/Peldatia_Backup/CustomWords/CustomizeListItem")
                For Each listItem As Xml.XmlNode In listItems
                    Dim reItem As CustomizeListItemSQL = CustomizeListItemSQL.ReadXMLItemLegacy(listItem, False)
                    Me.SqlSaveCustomWordItem(reItem, False)
                Next
        End Select
        Return True
    End Function

    ''' <summary>
    ''' Finds or creates the StudyCategory section and clears its children and attributes. It then
    ''' writes the default category id, a comment node and one CategoryItem for each live category.
    ''' Name, Id, CreateDate and AddTimeP are the attributes GetStudyCategoryLegacy reads back.
    ''' CreateDate is written as a non-negative file time, so restoring does not mark these
    ''' categories as deleted.
    ''' </summary>
    Public Sub SetStudyCategoryLegacy(ByVal doc As Xml.XmlDocument)
        Dim categoryDoc As Xml.XmlNode = doc.SelectSingleNode("/Peldatia_Backup/StudyCategory")
        If categoryDoc Is Nothing Then
            Dim parent As Xml.XmlNode = doc.SelectSingleNode("/Peldatia_Backup")
            categoryDoc = doc.CreateNode(Xml.XmlNodeType.Element, "StudyCategory", Nothing)
            parent.AppendChild(categoryDoc)
        Else
            categoryDoc.RemoveAll()
        End If
        Dim sysDefaultCategoryName As Xml.XmlAttribute = doc.CreateAttribute("DefaultCategory")
        sysDefaultCategoryName.Value = CStr(Me.CurrentDefaultStudyCategory)
        categoryDoc.Attributes.Append(sysDefaultCategoryName)
        Dim nodeStudyCategory As Xml.XmlNode = doc.CreateNode(Xml.XmlNodeType.Comment, Nothing, Nothing)
        nodeStudyCategory.Value = "生词本分组"
        categoryDoc.AppendChild(nodeStudyCategory)
        Dim categoryList As List(Of StudyCategoryItemSQL) = Me.StudyCategory
        For Each category As StudyCategoryItemSQL In categoryList
            Dim categoryNode As Xml.XmlElement = doc.CreateElement("CategoryItem")
            categoryDoc.AppendChild(categoryNode)
            categoryNode.SetAttribute("Name", category.Name)
            categoryNode.SetAttribute("Id", CStr(category.CategoryId))
            categoryNode.SetAttribute("Rating", "0")
            categoryNode.SetAttribute("Color", CStr(Color.Black.ToArgb()))
            categoryNode.SetAttribute("CreateDate", CStr(category.ItemAddtime.ToFileTimeUtc()))
            categoryNode.SetAttribute("AddTimeP", SyncItemBase.PTimeFromDateTime(category.ItemAddtime))
        Next
    End Sub

    ''' <summary>
    ''' Writes the live study items that have a category tag, in word order, using the same XML item
    ''' format that restore reads for version "2.0".
    ''' </summary>
    Public Sub SetStudyListLegacy(ByVal doc As Xml.XmlDocument)
        Dim listDoc As Xml.XmlNode = doc.SelectSingleNode("/Peldatia_Backup/StudyLists")
        If listDoc Is Nothing Then
            Dim parent As Xml.XmlNode = doc.SelectSingleNode("/Peldatia_Backup")
            listDoc = doc.CreateNode(Xml.XmlNodeType.Element, "StudyLists", Nothing)
            parent.AppendChild(listDoc)
        Else
            listDoc.RemoveAll()
        End If
        Dim nodeStudyLists As Xml.XmlNode = doc.CreateNode(Xml.XmlNodeType.Comment, Nothing, Nothing)
        nodeStudyLists.Value = "生词本记录"
        listDoc.AppendChild(nodeStudyLists)

        Dim studyItems As List(Of CustomizeListItemSQL) = Me.StudyList(False)
        CustomizeListItemSQL.WriteXMLItemLegacy(doc, listDoc, studyItems)
    End Sub

    ''' <summary>
    ''' Writes the live annotations, with notes and decoded highlight lines, in word order.
    ''' </summary>
    Public Sub SetAnnoListLegacy(ByVal doc As Xml.XmlDocument)
        Dim listDoc As Xml.XmlNode = doc.SelectSingleNode("/Peldatia_Backup/Annotations")
        If listDoc Is Nothing Then
            Dim parent As Xml.XmlNode = doc.SelectSingleNode("/Peldatia_Backup")
            listDoc = doc.CreateNode(Xml.XmlNodeType.Element, "Annotations", Nothing)
            parent.AppendChild(listDoc)
        Else
            listDoc.RemoveAll()
        End If
        Dim noteAnnotations As Xml.XmlNode = doc.CreateNode(Xml.XmlNodeType.Comment, Nothing, Nothing)
        noteAnnotations.Value = "笔记、高亮度标记"
        listDoc.AppendChild(noteAnnotations)

        Dim annoItems As List(Of CustomizeListItemSQL) = Me.AnnoList(False)
        CustomizeListItemSQL.WriteXMLItemLegacy(doc, listDoc, annoItems)
    End Sub

    ''' <summary>
    ''' Writes the live custom words in the order StudyList's sibling CusWordList returns them.
    ''' </summary>
    Public Sub SetCusWordListLegacy(ByVal doc As Xml.XmlDocument)
        Dim listDoc As Xml.XmlNode = doc.SelectSingleNode("/Peldatia_Backup/CustomWords")
        If listDoc Is Nothing Then
            Dim parent As Xml.XmlNode = doc.SelectSingleNode("/Peldatia_Backup")
            listDoc = doc.CreateNode(Xml.XmlNodeType.Element, "CustomWords", Nothing)
            parent.AppendChild(listDoc)
        Else
            listDoc.RemoveAll()
        End If
        Dim noteCusWords As Xml.XmlNode = doc.CreateNode(Xml.XmlNodeType.Comment, Nothing, Nothing)
        noteCusWords.Value = "自定义单词"
        listDoc.AppendChild(noteCusWords)

        Dim cusWordItems As List(Of CustomizeListItemSQL) = Me.CusWordList(False)
        CustomizeListItemSQL.WriteXMLItemLegacy(doc, listDoc, cusWordItems)
    End Sub

#End Region

#Region "Import / Export"

    Function ImportStudyList() As Boolean
        ' The return value is True whether the dialog is cancelled or an import runs; the import
        ' functions show their own results.
        Dim fileDialog As New OpenFileDialog()
        fileDialog.RestoreDirectory = True
        fileDialog.Filter = "生词本导出文件|*.xml| TXT 单词列表|*.txt"
        If fileDialog.ShowDialog() = DialogResult.OK Then
            ' Names ending in "txt", in any case, go to the text import. Every other file is
            ' parsed as XML.
            If fileDialog.FileName.EndsWith("txt", StringComparison.OrdinalIgnoreCase) Then
                ImportStudyListTxt(fileDialog.FileName)
            Else
                ImportStudyListXML(fileDialog.FileName)
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Reads one word per line and trims it. Lines that are empty or 300 or more characters long
    ''' are skipped. Each word is added to the default category with rating 1 through
    ''' AddStudyListItem, replacing any existing entry of the same word and type. The stored sync
    ''' time is then reset to ZERO_TIME, and the number added replaces "%1" in the message.
    ''' </summary>
    Function ImportStudyListTxt(ByVal fileName As String) As Boolean
        Try
            Dim reader As New IO.StreamReader(New IO.FileStream(fileName, IO.FileMode.Open, IO.FileAccess.Read))
            Dim cnt As Integer
            While reader.Peek() > -1
                Dim tmpWord As String = reader.ReadLine.Trim
                If tmpWord.Length > 0 AndAlso tmpWord.Length < 300 Then
                    Dim tmpItem As New CustomizeListItemSQL()
                    tmpItem.Word = tmpWord
                    tmpItem.Rating = 1
                    tmpItem.ItemAddtime = Now
                    If Not tmpItem.CategoryTag.Contains(CurrentDefaultStudyCategory) Then tmpItem.CategoryTag.Add(CurrentDefaultStudyCategory)
                    AddStudyListItem(tmpItem.dbidx, tmpItem.Rating, CurrentDefaultStudyCategory)
                    cnt += 1
                End If
            End While
            reader.Close()
            Me.Sync_LastSyncTime = ZERO_TIME
            MsgBox(FrResource.GetText("Customize.Msg.1").Replace("%1", cnt.ToString), MsgBoxStyle.Information, "西班牙语助手  ")
            Return True
        Catch ex As Exception
            MsgBox(FrResource.GetText("Customize.Msg.2") & ex.ToString, MsgBoxStyle.Critical, "西班牙语助手  ")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Files whose text contains the older export marker go to ImportStudyListXML_Old. Other files
    ''' are parsed as backups, and only their categories and study items are imported, inside one
    ''' transaction. The message reports the total number of live study items, not just the number
    ''' imported.
    ''' </summary>
    Function ImportStudyListXML(ByVal fileName As String) As Boolean
        Dim strReader As New IO.StreamReader(New IO.FileStream(fileName, IO.FileMode.Open, IO.FileAccess.Read))
        Dim CodeData As String = strReader.ReadToEnd
        strReader.Close()

        If CodeData.Contains("Peldatia_Exports") Then
            Return Me.ImportStudyListXML_Old(CodeData)
        End If

        Dim fs As New IO.FileStream(fileName, IO.FileMode.Open, IO.FileAccess.Read)
        If fs Is Nothing Then Return False

        Dim myXMLDoc As New Xml.XmlDocument
        myXMLDoc.XmlResolver = Nothing
        myXMLDoc.Load(fs)
        fs.Close()
        Dim version As String = myXMLDoc.GetElementsByTagName("Peldatia_Backup")(0).Attributes(0).Value

        Try
            Me.SqlBeginTransaction()
            Me.GetStudyCategoryLegacy(myXMLDoc, version)
            Me.GetStudyListLegacy(myXMLDoc, version)
            Me.SqlEndTransaction()
            MsgBox(FrResource.GetText("Customize.Msg.1").Replace("%1", CStr(Me.GetStudyItemCount(-1))), MsgBoxStyle.Information, "西班牙语助手  ")
            Return True
        Catch ex As Exception
            ' The transaction is still ended on failure, so rows saved before the exception are
            ' committed.
            Me.SqlEndTransaction()
            MsgBox(FrResource.GetText("Customize.Msg.2") & ex.ToString, MsgBoxStyle.Critical, "西班牙语助手  ")
        End Try
        Return False
    End Function

    ''' <summary>
    ''' The items are taken as the child nodes of the first child of the document's third top-level
    ''' node. Each item needs a word. A missing rating becomes 1, and an unreadable addtime becomes
    ''' the current time. An item that throws for any other reason is skipped without a message and
    ''' is not counted. Each save opens its own connection, so there is no surrounding transaction.
    ''' </summary>
    Private Function ImportStudyListXML_Old(ByVal xmldata As String) As Boolean
        Dim myXMLDoc As New Xml.XmlDocument
        myXMLDoc.XmlResolver = Nothing
        Dim cnt As Integer
        Try
            myXMLDoc.LoadXml(xmldata)
            Dim xmlparent As Xml.XmlNode = myXMLDoc.ChildNodes(2).ChildNodes(0)
            If xmlparent Is Nothing Then Return False
            Dim xmlItems As Xml.XmlNodeList = xmlparent.ChildNodes
            For Each xmlItem As Xml.XmlNode In xmlItems
                Dim reItem As CustomizeListItemSQL
                reItem = New CustomizeListItemSQL()
                Try
                    reItem.Word = xmlItem.Attributes.GetNamedItem("word").Value
                    If xmlItem.Attributes.GetNamedItem("rating") Is Nothing Then
                        reItem.Rating = 1
                    Else
                        reItem.Rating = Convert.ToInt32(xmlItem.Attributes.GetNamedItem("rating").Value)
                    End If
                    Dim iscg As Boolean = Convert.ToBoolean(xmlItem.Attributes.GetNamedItem("iscg").Value)
                    If iscg Then
                        reItem.dbidx.RecordType = Convert.ToInt32(xmlItem.Attributes.GetNamedItem("whichcg").Value)
                    End If
                    Try
                        reItem.ItemAddtime = Convert.ToDateTime(xmlItem.Attributes.GetNamedItem("addtime").Value)
                    Catch
                        reItem.ItemAddtime = Now
                    End Try
                    Me.SqlSaveStudyListItem(reItem, True)
                    cnt += 1
                Catch
                End Try
            Next
            MsgBox(FrResource.GetText("Customize.Msg.1").Replace("%1", cnt.ToString), MsgBoxStyle.Information, "西班牙语助手  ")
            Return True
        Catch ex As Exception
            MsgBox(FrResource.GetText("Customize.Msg.2") & ex.ToString, MsgBoxStyle.Critical, "西班牙语助手  ")
        End Try
        Return False
    End Function

#End Region

End Class
