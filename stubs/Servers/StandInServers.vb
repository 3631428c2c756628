' Stand-in for the servers that the programs and the library call, none of which can be had here:
' the translation bridge (api.dict-bridge.example) and the translate.google.com page it points at,
' sync (api.dictsync.example), updates (www.dictionary-updates.example), pictures and extra
' dictionaries (api.evviria.com, services.evviria.com), licence and error reports
' (www.selvafen.com). One HttpListener on port 80 serves them all, told apart by the Host header;
' /etc/hosts maps those names to 127.0.0.1 (.ci/run and the README set that up).
' Every answer is computed from the request or from what earlier requests stored. The licence
' activation always refuses (no serial code), and translation marks the text with the target
' language, as no translator is at hand.
Imports System.Collections.Concurrent
Imports System.Drawing
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Threading
Imports System.Web
Imports System.Xml
Imports System.Security

Module StandInServers
    Private DataDir As String
    Private ReadOnly Users As New ConcurrentDictionary(Of String, String())
    Private ReadOnly SyncLock1 As New Object
    Private ReadOnly SyncStore As New Dictionary(Of String, XmlElement)
    Private ReadOnly SyncDoc As New XmlDocument
    Private ReadOnly DrawLock As New Object

    Sub Main(ByVal args() As String)
        DataDir = If(args.Length > 0, args(0), Path.Combine(Path.GetTempPath, "peldatia-standin"))
        Directory.CreateDirectory(Path.Combine(DataDir, "updates"))
        Dim listener As New HttpListener
        listener.Prefixes.Add(If(args.Length > 1, args(1), "http://*:80/"))
        listener.Start()
        Console.WriteLine("stand-in servers listening, data in " & DataDir)
        Do
            Dim ctx As HttpListenerContext = listener.GetContext()
            ThreadPool.QueueUserWorkItem(Sub(o) Serve(ctx))
        Loop
    End Sub

    Private Sub Serve(ByVal ctx As HttpListenerContext)
        Dim status As Integer = 200, type As String = "text/plain; charset=utf-8", body() As Byte = Nothing
        Try
            Dim req As HttpListenerRequest = ctx.Request
            Dim raw As String = New StreamReader(req.InputStream, Encoding.UTF8).ReadToEnd
            Dim form As Specialized.NameValueCollection = HttpUtility.ParseQueryString(raw)
            Dim query As Specialized.NameValueCollection = req.QueryString
            Dim route As String = (req.Url.Host & req.Url.AbsolutePath).ToLowerInvariant
            Dim text As String = Nothing
            Select Case True
                Case route = "api.dict-bridge.example/api/v2/translation/getconfig"
                    type = "application/json"
                    text = LitJson.JsonMapper.ToJson(New Dictionary(Of String, Object) From {
                        {"version", 1}, {"url", "http://translate.google.com/translate_a/t"},
                        {"postBody", "client=t&text=" & HttpUtility.UrlEncode(form("trans_text")) & "&sl=" & form("src_lang") & "&tl=" & form("dest_lang")},
                        {"encoding", "utf-8"}, {"httpMethod", "POST"}, {"headKey", New String() {}}, {"headValue", New String() {}}})
                Case route = "translate.google.com/translate_a/t"
                    type = "application/json"
                    text = LitJson.JsonMapper.ToJson(New String()() {New String() {"[" & form("tl") & "] " & form("text"), form("text")}})
                Case route = "api.dict-bridge.example/api/v2/translation/parseresult"
                    type = "application/json"
                    Dim reply As LitJson.JsonData = LitJson.JsonMapper.ToObject(form("result"))
                    text = LitJson.JsonMapper.ToJson(New Dictionary(Of String, String) From {{"transResult", CStr(reply(0)(0)).Replace("¿", vbCrLf)}})
                Case route = "www.selvafen.com/activate/activateproduct.aspx"
                    text = ""
                Case route = "www.selvafen.com/product/error_report.aspx"
                    File.AppendAllText(Path.Combine(DataDir, "error_reports.txt"), form("msg") & vbLf)
                    text = "ok"
                Case route = "services.evviria.com/extradicservice.aspx"
                    text = ExtraDicList(query)
                Case route.StartsWith("api.evviria.com/api/v2/dicts/es/images/")
                    type = "application/json"
                    Dim word As String = HttpUtility.UrlDecode(req.Url.AbsolutePath.Substring("/api/v2/dicts/es/images/".Length))
                    text = "{""Img"":[{""Id"":""" & word & "-1"",""Url"":""http://api.evviria.com/images/1/" & HttpUtility.UrlPathEncode(word) & ".png""}," &
                           "{""Id"":""" & word & "-2"",""Url"":""http://api.evviria.com/images/2/" & HttpUtility.UrlPathEncode(word) & ".png""}]}"
                Case route.StartsWith("api.evviria.com/images/")
                    type = "image/png"
                    Dim parts() As String = req.Url.AbsolutePath.Split("/"c)
                    body = Picture(HttpUtility.UrlDecode(Path.GetFileNameWithoutExtension(parts(3))), CInt(parts(2)))
                Case route = "api.evviria.com/api/v2/dicts/image/reportinpropriety"
                    File.AppendAllText(Path.Combine(DataDir, "image_reports.txt"), query("id") & " " & query("word") & vbLf)
                    text = "ok"
                Case route = "api.dictsync.example/api/v2/auth/authorize"
                    type = "application/json"
                    text = Login(query("username"), query("password"))
                    If text Is Nothing Then status = 401 : text = "{""error"":""wrong user name or password""}"
                Case route = "api.dictsync.example/api/v2/customize/sync"
                    type = "text/xml; charset=utf-8"
                    ' The sync client posts its Base64 message without URL-encoding it.
                    text = Sync(req.Headers("Authorization"), raw.Substring(raw.IndexOf("msg=") + 4))
                    ' 403, not 401: Mono's client waits to resend a posted body on 401.
                    If text Is Nothing Then status = 403 : text = "unauthorized"
                Case route = "www.dictionary-updates.example/update/_updateinfo.es.v10.xml"
                    type = "text/xml; charset=utf-8"
                    text = UpdateInfo()
                Case route.StartsWith("www.dictionary-updates.example/update/")
                    type = "application/octet-stream"
                    body = File.ReadAllBytes(Path.Combine(DataDir, "updates", Path.GetFileName(req.Url.AbsolutePath)))
                Case Else
                    status = 404
                    text = "not found: " & route
            End Select
            If body Is Nothing Then body = Encoding.UTF8.GetBytes(text)
        Catch ex As Exception
            status = If(TypeOf ex Is FileNotFoundException, 404, 500)
            body = Encoding.UTF8.GetBytes(ex.Message)
        End Try
        Try
            ctx.Response.StatusCode = status
            ctx.Response.ContentType = type
            ctx.Response.ContentLength64 = body.Length
            ctx.Response.OutputStream.Write(body, 0, body.Length)
            ctx.Response.Close()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' The dictionaries offered for download: the .dic files of the data folder's dic\.
    ''' </summary>
    Private Function ExtraDicList(ByVal query As Specialized.NameValueCollection) As String
        Dim sb As New StringBuilder("<DicList ProductID=""" & query("ProductID") & """>")
        Dim dir As String = Path.Combine(DataDir, "dic")
        If Directory.Exists(dir) Then
            For Each f As String In Directory.GetFiles(dir, "*.dic")
                sb.AppendFormat("<Dic name=""{0}"" size=""{1}"" />", SecurityElement.Escape(Path.GetFileName(f)), New FileInfo(f).Length)
            Next
        End If
        Return sb.Append("</DicList>").ToString
    End Function

    ''' <summary>
    ''' A picture of the word, in a colour that tells the pictures apart.
    ''' </summary>
    Private Function Picture(ByVal word As String, ByVal n As Integer) As Byte()
        ' One at a time: libgdiplus does not draw text from two threads at once.
        SyncLock DrawLock
            Using bmp As New Bitmap(200, 120), g As Graphics = Graphics.FromImage(bmp), ms As New MemoryStream
                g.Clear(If(n = 1, Color.LightSteelBlue, Color.Khaki))
                g.DrawString(word, New Font(FontFamily.GenericSansSerif, 18), Brushes.Black, 10, 40)
                bmp.Save(ms, Imaging.ImageFormat.Png)
                Return ms.ToArray
            End Using
        End SyncLock
    End Function

    ''' <summary>
    ''' The first login of a name registers it with its password; later logins must give the same
    ''' password. Each login gets a new token.
    ''' </summary>
    Private Function Login(ByVal username As String, ByVal password As String) As String
        If String.IsNullOrEmpty(username) OrElse String.IsNullOrEmpty(password) Then Return Nothing
        Dim user() As String = Users.GetOrAdd(username, Function(k) New String() {password, (Users.Count + 1).ToString, Nothing})
        If user(0) <> password Then Return Nothing
        user(2) = Guid.NewGuid.ToString("N")
        Return "{""token"":""" & user(2) & """,""userid"":""" & user(1) & """}"
    End Function

    ''' <summary>
    ''' Keeps every category and item a client sends (the last one of each key wins), stamped with
    ''' the server's time, and answers with all that changed since the client's last sync.
    ''' </summary>
    Private Function Sync(ByVal authorization As String, ByVal msg As String) As String
        If authorization Is Nothing OrElse Not authorization.StartsWith("QYN ") Then Return Nothing
        Dim auth As LitJson.JsonData = LitJson.JsonMapper.ToObject(Encoding.UTF8.GetString(Convert.FromBase64String(authorization.Substring(4))))
        Dim userid As String = CStr(auth("userid")), token As String = CStr(auth("token"))
        If Not Users.Values.Any(Function(u) u(1) = userid AndAlso u(2) = token) Then Return Nothing
        Dim doc As New XmlDocument
        doc.LoadXml(Encoding.UTF8.GetString(Convert.FromBase64String(msg)))
        Dim root As XmlElement = doc.DocumentElement
        Dim now As String = DateTime.UtcNow.ToString("yyyyMMdd'T'HHmmss")
        Dim since As String = root.GetAttribute("lastSyncTimestamp")
        Dim reply As New XmlDocument
        reply.LoadXml("<EudicSync version=""1.0"" serverTimestamp=""" & now & """><StudyCategory/><StudyLists/><Annotations/><CustomWords/></EudicSync>")
        SyncLock SyncLock1
            For Each section As XmlElement In root.ChildNodes
                For Each item As XmlElement In section.ChildNodes
                    Dim key As String = userid & "/" & section.Name & "/" & If(item.Name = "CategoryItem", item.GetAttribute("id"), item.GetAttribute("word").ToLowerInvariant & "/" & item.GetAttribute("itemType"))
                    Dim kept As XmlElement = CType(SyncDoc.ImportNode(item, True), XmlElement)
                    kept.SetAttribute("serverTimestamp", now)
                    SyncStore(key) = kept
                Next
            Next
            For Each entry As KeyValuePair(Of String, XmlElement) In SyncStore
                Dim parts() As String = entry.Key.Split("/"c)
                If parts(0) <> userid OrElse String.CompareOrdinal(entry.Value.GetAttribute("serverTimestamp"), since) < 0 Then Continue For
                reply.DocumentElement(parts(1)).AppendChild(reply.ImportNode(entry.Value, True))
            Next
        End SyncLock
        Return reply.OuterXml
    End Function

    ''' <summary>
    ''' The update list, from the files of the data folder's updates\: app-VERSION.exe are program
    ''' releases, dic-VERSION.dat dictionary releases; the newest program is the file to fetch.
    ''' </summary>
    Private Function UpdateInfo() As String
        Dim files() As FileInfo = New DirectoryInfo(Path.Combine(DataDir, "updates")).GetFiles().OrderBy(Function(f) f.Name).ToArray
        Dim apps = files.Where(Function(f) f.Name.StartsWith("app-")).ToArray
        Dim sb As New StringBuilder("<Peldatia_Update><ServerLists>")
        If apps.Length > 0 Then
            sb.AppendFormat("<Server ServerName=""stand-in"" ServerAddress=""127.0.0.1"" UpdateFileAddress=""http://www.dictionary-updates.example/update/{0}"" />", apps.Last.Name)
        End If
        sb.Append("</ServerLists><AppUpdateLists>")
        For Each f As FileInfo In apps
            sb.Append(UpdateItem(f))
        Next
        sb.Append("</AppUpdateLists><DicUpdateLists>")
        For Each f As FileInfo In files.Where(Function(x) x.Name.StartsWith("dic-"))
            sb.Append(UpdateItem(f))
        Next
        Return sb.Append("</DicUpdateLists></Peldatia_Update>").ToString
    End Function

    Private Function UpdateItem(ByVal f As FileInfo) As String
        Dim ver As String = Path.GetFileNameWithoutExtension(f.Name).Substring(4)
        Return String.Format("<UpdateItem Ver=""{0}"" Date=""{1:yyyy-MM-dd}"" Info=""{2} ({3} bytes)"" />", SecurityElement.Escape(ver), f.LastWriteTime, SecurityElement.Escape(f.Name), f.Length)
    End Function
End Module
