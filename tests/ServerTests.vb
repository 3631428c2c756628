''' <summary>
''' The library parts that talk to servers, against the stand-in servers that tests/run starts
''' (their data folder is PELDATIA_STANDIN_DATA).
''' </summary>
Public Class ServerTests
    ''' <summary>
    ''' Tests put files in this folder for the servers to serve and read the servers' report files
    ''' back from it.
    ''' </summary>
    Private Shared ReadOnly ServerData As String = Environment.GetEnvironmentVariable("PELDATIA_STANDIN_DATA")

    Public Sub New()
        FrResource.Initialize()
    End Sub

    ''' <summary>Waits, pumping messages, until the event handler has filled the result.</summary>
    Private Shared Function Await(Of T)(ByVal result As Func(Of T)) As T
        ' Pump returns False if the limit of 30 passes first, which fails the test. Otherwise the
        ' event handler's value is read through the closure.
        Assert.True(UiDriver.Pump(Function() result() IsNot Nothing, 30))
        Return result()
    End Function

    ''' <summary>
    ''' Returns {ok, err} from LoginCompleted. Each call adds a new handler, and handlers from
    ''' earlier calls still fire but fill their own locals.
    ''' </summary>
    Private Shared Function Login(ByVal sync As SyncManager, ByVal user As String, ByVal password As String) As Object()
        Dim result As Object() = Nothing
        AddHandler sync.LoginCompleted, Sub(ok, err) result = {ok, err}
        sync.DoLogin(user, password)
        Return Await(Function() result)
    End Function

    ''' <summary>
    ''' The label names which sync timed out when Pump gives up.
    ''' </summary>
    Private Shared Function Sync(ByVal manager As SyncManager, Optional ByVal label As String = "") As Object()
        Dim result As Object() = Nothing
        AddHandler manager.SyncCompleted, Sub(ok, err) result = {ok, err}
        manager.DoSync()
        Assert.True(UiDriver.Pump(Function() result IsNot Nothing, 30), label)
        Return result
    End Function

    <Fact>
    Public Sub LoginAndSyncCarryWordsToAnotherStore()
        ' A fresh user name on every run keeps server accounts from clashing between runs.
        Dim user As String = "u" & Guid.NewGuid.ToString("N")
        IO.File.Delete(FrDBConstants.myUserAppDataPath & "/study.db")
        Dim config As New Configuration
        Dim store As New CustomizeSQL
        store.AddStudyListItem(New DBIndex(DBEnums.RecordItem_TYPE.DIC_Item, "maison"), 3, store.CurrentDefaultStudyCategory)
        store.AddCusWord("mot", "单词")
        store.AddCusWord("nom", "名字")
        Dim manager As New SyncManager(store, config)
        ' An empty password is refused, and "secret" succeeds and stores a 32-character token. A
        ' new manager with the same user then fails with "wrong", so the account keeps the first
        ' password.
        Assert.Equal(False, Login(manager, user, "")(0))
        Assert.Equal(True, Login(manager, user, "secret")(0))
        Assert.Equal(32, config.Sync_Token.Length)
        Assert.Equal(False, Login(New SyncManager(store, New Configuration), user, "wrong")(0))
        Assert.Equal(True, Sync(manager)(0))
        Assert.NotEqual(CustomizeSQL.ZERO_TIME, store.Sync_LastSyncTime)

        ' A new database with the same configuration, and so the same token and user id, acts as a
        ' second store. Its first sync brings maison and mot down.
        IO.File.Delete(FrDBConstants.myUserAppDataPath & "/study.db")
        Dim other As New CustomizeSQL
        Assert.Equal(True, Sync(New SyncManager(other, config), "second store")(0))
        Assert.Equal({"maison"}, other.StudyList(False).Select(Function(i) i.Word).ToArray)
        Assert.Equal("单词", other.GetCusWordExp("mot"))
        ' A refusal is reported once, with the server's status.
        Dim refused As New SyncManager(other, New Configuration With {.Sync_Token = "bad", .Sync_UserId = config.Sync_UserId})
        Dim raised As Integer
        AddHandler refused.SyncCompleted, Sub(ok, err) raised += 1
        Assert.Equal(New Object() {False, "Forbidden"}, Sync(refused, "bad token"))
        ' The extra pump gives a second SyncCompleted time to arrive before the count is checked.
        UiDriver.Pump(Function() False, 1)
        Assert.Equal(1, raised)
        ' A reply that breaks off is asked for again: the sync time stays.
        Dim synced As Long = other.Sync_LastSyncTime
        ' ParseSyncXML returns False for this reply, and the reply's serverTimestamp is not
        ' adopted.
        Assert.False(New SyncManager(other, config).ParseSyncXML("<EudicSync serverTimestamp=""20300101T000000""><StudyLists><CustomizeListItem word=""x"" /></StudyLists></EudicSync>"))
        Assert.Equal(synced, other.Sync_LastSyncTime)

        ' Removals and a changed custom word reach the server once, and from it a third store.
        other.UpdateStudyListRating(New DBIndex(DBEnums.RecordItem_TYPE.DIC_Item, "maison"), 0, Nothing, Nothing)
        other.AddCusWord("mot", "词")
        other.AddCusWord("nom", "名")
        other.RemoveCuswordItem("nom")
        Assert.Equal(True, Sync(New SyncManager(other, config), "changes")(0))
        Assert.Empty(other.CusWordList(True))
        IO.File.Delete(FrDBConstants.myUserAppDataPath & "/study.db")
        Dim third As New CustomizeSQL
        Assert.Equal(True, Sync(New SyncManager(third, config), "third store")(0))
        Assert.Empty(third.StudyList(False))
        Assert.Equal({"词"}, third.CusWordList(False).Select(Function(i) i.userExp).ToArray)
    End Sub

    <Fact>
    Public Sub UpdateCheckFindsTheNewestReleaseAndDownloadsIt()
        Dim updates As String = IO.Path.Combine(ServerData, "updates")
        IO.Directory.CreateDirectory(updates)
        ' The 5000-byte patterned file lets the download be compared byte for byte with the served
        ' file.
        IO.File.WriteAllBytes(IO.Path.Combine(updates, "app-9.9.9.exe"), Enumerable.Range(0, 5000).Select(Function(i) CByte(i Mod 251)).ToArray)
        IO.File.WriteAllText(IO.Path.Combine(updates, "dic-2.0.dat"), "dic")
        IO.File.WriteAllText(IO.Path.Combine(updates, "app-10.0.exe"), "app")
        Dim upd As New WebUpdate With {.CurrentAppVer = "9.0"}
        Dim found As Object = Nothing, failed As String = Nothing, done As Object = Nothing
        AddHandler upd.OnGetInfoFinished, Sub(exists) found = exists
        AddHandler upd.OnFailed, Sub(msg) failed = msg
        AddHandler upd.OnDownloadFinished, Sub(s, e) done = e
        upd.StartGetInfo()
        Assert.Equal(True, Await(Function() found))
        ' With CurrentAppVer 9.0, the asserts show app 9.9.9 and dictionary 2.0 chosen, and both
        ' app versions listed in the detail text.
        Assert.Equal({"9.9.9", "2.0"}, {upd.AppVer, upd.DicVer})
        Assert.EndsWith("/update/app-9.9.9.exe", upd.RemoteFileAddress)
        Assert.Contains(FrResource.GetText("frmUpt.UpdateInfo") & "stand-in", upd.UpdateDetail)
        Assert.Contains("9.9.9", upd.UpdateDetail)
        Assert.Contains("10.0", upd.UpdateDetail)
        upd.StartDownload()
        Await(Function() done)
        Assert.Equal(IO.File.ReadAllBytes(IO.Path.Combine(updates, "app-9.9.9.exe")), IO.File.ReadAllBytes(WebUpdate.LocalExeUpdateFile))

        ' A missing file reports the DownloadFail text through OnFailed.
        upd.RemoteFileAddress &= ".missing"
        upd.StartDownload()
        Assert.Equal(FrResource.GetText("frmUpt.DownloadFail"), Await(Function() failed))
        failed = Nothing
        ' CancelAll before StartDownload makes the download thread end without raising OnFailed,
        ' which Join then lets the test check.
        upd.CancelAll()
        upd.StartDownload()
        upd.thd.Join()
        Assert.Null(failed)
        ' Without the updates folder the info request fails. Finally recreates the folder so later
        ' tests find it.
        IO.Directory.Delete(updates, True)
        Try
            Dim broken As New WebUpdate
            AddHandler broken.OnFailed, Sub(msg) failed = msg
            broken.StartGetInfo()
            Assert.Equal(FrResource.GetText("frmUpt.DownloadFail"), Await(Function() failed))
        Finally
            IO.Directory.CreateDirectory(updates)
        End Try
    End Sub

    <Fact>
    Public Sub PictureSelectorSavesReportsAndDisables()
        Dim thumb As String = FrDBConstants.myUserAppDataPath & "/thumbs/maison"
        Using libs As New DicLibsWindows(Nothing, True)
            Dim dlg As New ThumbnailSelector("maison", libs)
            dlg.Show()
            Dim list As ListView = UiDriver.Field(Of ListView)(dlg, "_listView")
            ' The dialog lists two pictures for maison.
            Assert.True(UiDriver.Pump(Function() list.Items.Count = 2))
            ' A picture that could not be had is left out.
            Dim failed As Object = Activator.CreateInstance(GetType(Net.DownloadDataCompletedEventArgs), Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance,
                                                            Nothing, New Object() {Nothing, New Net.WebException("refused"), False, "maison-3"}, Nothing)
            UiDriver.Invoke(dlg, "DownloadImageDataComplete", Nothing, failed)
            Assert.Equal(2, list.Items.Count)
            ' Selecting an item closes the dialog with OK and saves a 150 by 150 thumbnail.
            list.Items(0).Selected = True
            Assert.Equal(DialogResult.OK, dlg.DialogResult)
            Assert.StartsWith("maison-", dlg.selectedImageId)
            Assert.Equal(New Size(150, 150), Image.FromFile(thumb).Size)
            ' The UiDriver answers Yes to the dialog's messages. Report deletes the thumbnail and
            ' posts the picture id and word, which the server appends to image_reports.txt.
            Using ui As New UiDriver(dlg) With {.Answer = DialogResult.Yes}
                UiDriver.Field(Of Button)(dlg, "_btnReport").PerformClick()
                Assert.False(IO.File.Exists(thumb))
                Assert.True(UiDriver.Pump(Function() IO.File.Exists(ServerData & "/image_reports.txt") AndAlso IO.File.ReadAllText(ServerData & "/image_reports.txt").Contains(dlg.selectedImageId & " maison")))
                UiDriver.Field(Of Button)(dlg, "_btnDisable").PerformClick()
                Assert.Equal(2, ui.Messages.Count - 1)
                Assert.Equal(DialogResult.No, dlg.DialogResult)
            End Using
            ' Disable stores "True" in the user registry and closes the dialog with No.
            Assert.Equal("True", SystemCtrl.RegReadData_User("Software\Francophonie\Eshelper\Miscellaneous", "DisableImageDict", Nothing))
            dlg.Dispose()
        End Using
    End Sub

    <Fact>
    Public Sub ExtraDictionariesReportsAndDownloads()
        IO.Directory.CreateDirectory(ServerData & "/dic")
        IO.File.WriteAllText(ServerData & "/dic/extra.dic", "12345")
        ' The listing reports the file's size, 5 bytes for "12345".
        Assert.Equal("<DicList ProductID=""31""><Dic name=""extra.dic"" size=""5"" /></DicList>", SystemCtrl.GetExtDicList)
        Dim report As String = "rapport " & Guid.NewGuid.ToString
        ' Sending the error report closes the dialog with OK. The server then holds exactly one
        ' line starting with the given prefix.
        Using ui As New UiDriver, dlg As New frmErrorReporter(report)
            dlg.tbEmail.Text = "a@b.c"
            dlg.Show()
            dlg.btnSend.PerformClick()
            Assert.Equal(DialogResult.OK, dlg.DialogResult)
        End Using
        Assert.Equal(1, IO.File.ReadAllLines(ServerData & "/error_reports.txt").Count(Function(l) l.StartsWith("jfJhjOMhUh")))
        ' Nothing listens on port 9, so PostDataToServer returns "error", and DownloadWebDataSync
        ' below returns Nothing.
        Assert.Equal("error", SystemCtrl.PostDataToServer("x=1", "http://127.0.0.1:9/"))
        ' Each answer is closed: the third request to one server does not wait for a connection.
        For i As Integer = 1 To 3
            Assert.Equal(&H89, SystemCtrl.DownloadWebDataSync("http://api.evviria.com/images/1/livre.png")(0))
            Assert.True(SystemCtrl.SendWebReport("rapport " & i, "a@b.c"))
            Assert.Equal("", SystemCtrl.GetREGKeyOnline("XABCDE-FGHIJ-KLMNO-PQR", True))
        Next
        Assert.Null(SystemCtrl.DownloadWebDataSync("http://127.0.0.1:9/none"))
    End Sub
End Class
