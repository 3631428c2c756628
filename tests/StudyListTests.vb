''' <summary>
''' The study-list store (study.db in the user data folder) and the HTML export, called as the
''' main program calls them, each test on a new store.
''' </summary>
Public Class StudyListTests
    ''' <summary>
    ''' Every file path in these tests is this folder plus a file name, so the store and the legacy
    ''' list files are looked up where the program keeps them.
    ''' </summary>
    Private Shared ReadOnly Data As String = FrDBConstants.myUserAppDataPath & "/"

    ''' <summary>
    ''' xUnit builds a new instance for each test, so this runs before each one. Deleting the store
    ''' and both legacy list files gives every test an empty start. File.Delete does nothing for a
    ''' missing file. Resources are loaded first because several expected texts come from
    ''' FrResource.GetText.
    ''' </summary>
    Public Sub New()
        FrResource.Initialize()
        For Each f As String In {"study.db", "Lists.bin", "Lists.bin.old"}
            IO.File.Delete(Data & f)
        Next
    End Sub

    ''' <summary>
    ''' Wraps a headword as a dictionary-item index, the key the store calls below take.
    ''' </summary>
    Private Shared Function Word(ByVal w As String) As DBIndex
        Return New DBIndex(DBEnums.RecordItem_TYPE.DIC_Item, w)
    End Function

    ''' <summary>
    ''' Keeps the list order, so the assertions check order as well as content.
    ''' </summary>
    Private Shared Function Words(ByVal list As List(Of CustomizeListItemSQL)) As String()
        Return list.Select(Function(i) i.Word).ToArray
    End Function

    ''' <summary>Records the page scripts the store runs, as the main window's view would run them.</summary>
    Private Class RecordingHtml
        Inherits Html.HtmlControl
        Public ReadOnly Calls As New List(Of String)
        ''' <summary>
        ''' Logs each call as name(args joined by commas); for example, a rating of 2 logs
        ''' "SetStudyRating(2)". ConvertLegacyHighlight answers "new:" plus its first argument, and
        ''' every other script answers Nothing.
        ''' </summary>
        Protected Overrides Function InvokeScript(ByVal name As String, ByVal ParamArray args() As Object) As Object
            Calls.Add(name & "(" & String.Join(",", args) & ")")
            Return If(name = "ConvertLegacyHighlight", "new:" & CStr(args(0)), Nothing)
        End Function
    End Class

    <Fact>
    Public Sub OpenCreatesTheStoreAndMigratesALegacyListOnce()
        Dim legacy As New CustomizeClassLegacy
        legacy.LoadLists()
        legacy.AddStudyList(Word("maison"), 3, 0)
        legacy.AddHighLight(Word("monde"), "ab", "255")
        legacy.StudyCategory.Add(New StudyCategoryItem("旧分类", 7))
        ' The word livre goes into category 7, which is removed before saving. So maison, in
        ' category 0, is the only word expected after migration.
        legacy.AddStudyList(Word("livre"), 2, 7)
        legacy.RemoveCategory(7)
        legacy.SaveLists()
        Dim store As New CustomizeSQL
        Assert.Equal({"maison"}, Words(store.StudyList(False)))
        Assert.DoesNotContain(store.StudyCategory, Function(c) c.Name = "旧分类")
        ' The legacy highlight's two parts are expected as one string that ends in @255.
        Assert.Equal("YWI=@255", store.AnnoList(False).Single.LegacyHighlight)
        ' After migration Lists.bin survives only as Lists.bin.old, so a later open finds no
        ' legacy list to import.
        Assert.False(IO.File.Exists(Data & "Lists.bin"))
        Assert.True(IO.File.Exists(Data & "Lists.bin.old"))
        ' Reopening gives a count of 2, not 3, which shows the second open did not import maison
        ' again.
        store.AddStudyListItem(Word("livre"), 1, 0)
        Assert.Equal(2, New CustomizeSQL().GetStudyItemCount(-1))

        ' The default moves past a removed category; a copied item keeps its own tags.
        Dim later As New CustomizeClassLegacy
        later.LoadLists()
        later.StudyCategory.Add(New StudyCategoryItem("旧分类", 7))
        later.StudyCategory.Add(New StudyCategoryItem("新分类", 8))
        ' Removing category 7 and then category 0 leaves 8 as the default.
        later.RemoveCategory(7)
        later.RemoveCategory(0)
        Assert.Equal(8, later.Default_Study_CatId)
        Dim item As New CustomizeListItem()
        ' The clone gets its own tag list: adding 8 to the clone leaves the original's tags
        ' without it.
        item.GetClone.CategoryTag.Add(8)
        Assert.DoesNotContain(8, item.CategoryTag)
    End Sub

    <Fact>
    Public Sub CategoriesKeepADefaultAndTakeTheirWordsAlong()
        Dim store As New CustomizeSQL
        ' A new store starts with exactly this one category.
        Assert.Equal("我的生词本", store.StudyCategory.Single.Name)
        Dim verbs As StudyCategoryItemSQL = store.AddCategoryItem("动词")
        store.AddStudyListItem(Word("aimer"), 2, verbs.CategoryId)
        store.AddStudyListItem(Word("maison"), 2, 0)
        Assert.Equal(1, store.GetStudyItemCount(verbs.CategoryId))
        store.CurrentDefaultStudyCategory = verbs.CategoryId
        ' The reorder is made on the in-memory list and saved by UpdateCategoryOrderSeed. Emptying
        ' the cache makes the next read come from the store, so the asserted order is the saved
        ' one.
        store.StudyCategory.Reverse()
        store.UpdateCategoryOrderSeed()
        store.EmptyStudyListCategoryCache()
        Assert.Equal({"动词", "我的生词本"}, store.StudyCategory.Select(Function(c) c.Name).ToArray)
        ' Removing the current default category resets the default to 0 and takes aimer out of the
        ' study list with it.
        Assert.True(store.RemoveCategory(verbs.CategoryId))
        Assert.Equal(0, store.CurrentDefaultStudyCategory)
        Assert.Equal({"maison"}, Words(store.StudyList(False)))
        Using ui As New UiDriver
            ' Category 0 cannot be removed. The refusal shows a message box, which UiDriver closes
            ' and records.
            Assert.False(store.RemoveCategory(0))
            Assert.Equal({FrResource.GetText("FrmCat.DelInfo2")}, ui.Messages.ToArray)
        End Using
    End Sub

    <Fact>
    Public Sub RatingsAddRemoveAndSortTheStudyWords()
        Dim store As New CustomizeSQL
        Dim html As New RecordingHtml
        Using tray As New NotifyIcon
            ' Rating a word that is not listed yet adds it and opens a notice showing the new word
            ' count.
            store.UpdateStudyListRating(Word("zebre"), 2, html, tray)
            Assert.Contains(Application.OpenForms.Cast(Of Form), Function(b) b.Text = "单词 zebre 已添加到生词本，生词本中现有 1 个单词。")
            store.UpdateStudyListRating(Word("aimer"), 5, html, tray)
            store.UpdateStudyListRating(Word("zebre"), 4, html, tray)
            ' maison is added with rating 1 and the oldest add time, so each sort mode places it
            ' differently.
            Dim item As New CustomizeListItemSQL(Word("maison")) With {.Rating = 1, .ItemAddtime = New DateTime(2020, 1, 1)}
            store.AddStudyList(item)
            Assert.Equal(4, store.SqlGetStudyListItemRating(Word("zebre")))
            Assert.Equal("@0", store.StudyList(False).First(Function(i) i.Word = "aimer").CategoryTagLine)
            ' Mode 1 sorts alphabetically. Mode 2 sorts by rating, highest first: aimer 5, zebre
            ' 4, maison 1. Mode 0 puts maison, the oldest, last.
            Assert.Equal({"aimer", "maison", "zebre"}, Words(store.GetSortedList(CustomizeSQL.CustomizeListType.StudyList, 1)))
            Assert.Equal({"aimer", "zebre", "maison"}, Words(store.GetSortedList(CustomizeSQL.CustomizeListType.StudyList, 2)))
            Assert.Equal("maison", Words(store.GetSortedList(CustomizeSQL.CustomizeListType.StudyList, 0)).Last)
            ' A rating of 0 removes the word, and its stored rating then reads 0.
            store.UpdateStudyListRating(Word("zebre"), 0, html, tray)
        End Using
        Assert.Equal(0, store.SqlGetStudyListItemRating(Word("zebre")))
        Assert.Equal({"aimer", "maison"}, Words(store.GetSortedList(CustomizeSQL.CustomizeListType.StudyList, 1)))
        ' Every rating call, including the removing one, runs SetStudyRating on the page with the
        ' new value.
        Assert.Equal({"SetStudyRating(2)", "SetStudyRating(5)", "SetStudyRating(4)", "SetStudyRating(0)"}, html.Calls.ToArray)
    End Sub

    <Fact>
    Public Sub NotesHighlightsCustomWordsAndHistory()
        Dim store As New CustomizeSQL
        Dim html As New RecordingHtml
        Using ui As New UiDriver
            ' The note dialog is filled in and confirmed as a user would do it, before UiDriver
            ' would otherwise answer it.
            ui.OnDialog = Sub(d)
                              Dim note As frmAnnoAdd = CType(d, frmAnnoAdd)
                              note.tbNote.Text = "阴性名词"
                              note.btnOK.PerformClick()
                          End Sub
            store.AddNote(Word("maison"))
        End Using
        store.AddHighLight(Word("maison"), "h1")
        store.AddHighLight(Word("maison"), "h2")
        store.ShowAnno(Word("maison"), html)
        ' ShowAnno sets the note first, then restores both highlights in the order they were
        ' added, joined by $.
        Assert.Equal({"SetNote(阴性名词)", "RestoreHighLight(h1$h2)"}, html.Calls.ToArray)
        Assert.True(store.RemoveAnnoHighlight(Word("maison"), html))
        Assert.Equal("eval(clearAllHighlight();)", html.Calls.Last)
        store.RemoveAnnoListItem(Word("maison"))
        Assert.Empty(store.AnnoList(False))

        store.AddCusWord("mot", "词")
        store.AddCusWord("nom", "名字")
        ' Adding mot again replaces its meaning, and the lookup by MOT shows that case is ignored.
        store.AddCusWord("mot", "单词")
        Assert.Equal("单词", store.GetCusWordExp("MOT"))
        ' The words between m and n include mot; nom sorts after n and is left out.
        Assert.Equal({"mot"}, store.GetCusWordList("m", "n").ToArray)
        store.RemoveCuswordItem("mot")
        Assert.Null(store.GetCusWordExp("mot"))

        store.AddHistory(Word("aimer"))
        store.AddHistory(Word("monde"))
        ' The repeated monde is kept once, and the history lists the newest first.
        store.AddHistory(Word("monde"))
        Dim config As New Configuration
        ' The history is saved into the configuration and read back by a new store.
        store.SaveLists(config)
        Dim again As New CustomizeSQL
        Assert.Equal({"monde", "aimer"}, Words(again.HisList))
        again.GenerateStartupList(config)
        Assert.Equal("历史记录：<a href=""dic://monde"">monde</a>&nbsp;&nbsp;<a href=""dic://aimer"">aimer</a>&nbsp;&nbsp;", config.System_Startup_HisList)
    End Sub

    <Fact>
    Public Sub BackupAndRestoreVersions1And2()
        Dim file As String = IO.Path.GetTempFileName
        Dim store As New CustomizeSQL
        Dim verbs As StudyCategoryItemSQL = store.AddCategoryItem("动词")
        store.AddStudyListItem(Word("aimer"), 3, verbs.CategoryId)
        store.CurrentDefaultStudyCategory = verbs.CategoryId
        store.AddCusWord("mot", "单词")
        Assert.True(store.PerformBackup(file))
        ' Deleting the store makes the restore fill a new, empty store.
        IO.File.Delete(Data & "study.db")
        Dim restored As New CustomizeSQL
        ' The backup file stays open for reading during the restore, so the restore must accept a
        ' file that another reader shares.
        Using ui As New UiDriver, reader As New IO.FileStream(file, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
            Assert.True(restored.PerformRestore(file))
        End Using
        Assert.Equal({"aimer"}, Words(restored.StudyList(False)))
        Assert.Equal("单词", restored.GetCusWordExp("mot"))
        ' The restored default category is also saved, since a new store reads it back.
        Assert.Equal(verbs.CategoryId, New CustomizeSQL().CurrentDefaultStudyCategory)
        Assert.Contains(restored.StudyCategory, Function(c) c.Name = "动词")

        ' A hand-written version 1.0 backup. The restore should parse its addtime as a date and
        ' time and keep its id as the record id.
        IO.File.WriteAllText(file, "<Peldatia_Backup BackupFileVersion=""1.0""><StudyCategory /><StudyLists>" &
            "<StudyListItem word=""livre"" id=""5"" iscg=""False"" addtime=""2021-02-03 04:05:06"" /></StudyLists></Peldatia_Backup>")
        Using ui As New UiDriver
            Assert.True(restored.PerformRestore(file))
        End Using
        Dim livre As CustomizeListItemSQL = restored.StudyList(False).Single(Function(i) i.Word = "livre")
        Assert.Equal(New DateTime(2021, 2, 3, 4, 5, 6), livre.ItemAddtime)
        Assert.Equal(5, livre.dbidx.RecordId)
    End Sub

    <Fact>
    Public Sub ImportTextBackupAndOldExportFiles()
        Dim file As String = IO.Path.GetTempFileName
        Dim store As New CustomizeSQL
        Using ui As New UiDriver
            ' The blank line is skipped and the spaces around monde are trimmed, so this import
            ' reports 2 words.
            IO.File.WriteAllLines(file, {"aimer", "", "  monde  "})
            Assert.True(store.ImportStudyListTxt(file))
            ' The second Item has no word, so this import reports 1 word.
            IO.File.WriteAllText(file, "<?xml version=""1.0""?><!--export--><Peldatia_Exports><List>" &
                "<Item word=""livre"" rating=""4"" iscg=""False"" addtime=""2021-02-03"" /><Item rating=""2"" /></List></Peldatia_Exports>")
            Assert.True(store.ImportStudyListXML(file))
            ' The new-format backup is read by the export importer as well, which reports all 3
            ' words.
            store.PerformBackup(file)
            IO.File.Delete(Data & "study.db")
            Using reader As New IO.FileStream(file, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
                Assert.True(New CustomizeSQL().ImportStudyListXML(file))
            End Using
            ' One message per import, with %1 replaced by its count: 2, 1 and 3.
            Assert.Equal({"2", "1", "3"}.Select(Function(n) FrResource.GetText("Customize.Msg.1").Replace("%1", n)), ui.Messages)
        End Using
        Assert.Equal({"aimer", "livre", "monde"}, Words(New CustomizeSQL().GetSortedList(CustomizeSQL.CustomizeListType.StudyList, 1)))
    End Sub

    <Fact>
    Public Sub ExportsTheListAsAnHtmlPage()
        Dim file As String = IO.Path.GetTempFileName
        Dim page As New StudyListSaveHTMLClass
        ' The line break inside the meaning becomes <BR> in the exported row.
        page.AddWord("maison", "n.f." & vbCrLf & "房子", "2024-01-01", 3)
        page.AddWord("monde", "世界", "2024-01-02", 1)
        Dim folder As String = Environment.CurrentDirectory
        ' Writing shows exactly one message box, which is answered No.
        Using ui As New UiDriver With {.Answer = DialogResult.No}
            page.WriteFile(file)
            Assert.Single(ui.Messages)
        End Using
        ' The working folder is put back so that later tests do not depend on where the write left
        ' it.
        Environment.CurrentDirectory = folder
        Dim html As String = IO.File.ReadAllText(file, Text.Encoding.UTF8)
        ' Rows are numbered from 1 in the order the words were added.
        Assert.Contains("<tr><td>1</td><td>maison</td><td>n.f.<BR>房子</td><td>2024-01-01</td><td>3</td></tr><tr><td>2</td><td>monde</td>", html)
        Assert.Contains("共 2 个单词", html)
    End Sub

    <Fact>
    Public Sub CategoryTagLineKeepsEachNumberOnce()
        Dim item As New CustomizeListItemSQL
        ' Parsing keeps each number once, drops the non-numeric and empty parts, and writes the
        ' tags back as "@0@5".
        item.CategoryTagLine = "@0@5@5@x@"
        Assert.Equal({0L, 5L}, item.CategoryTag.ToArray)
        Assert.Equal("@0@5", item.CategoryTagLine)
    End Sub
End Class
