Imports System.Net
Imports System.Xml
Imports System.IO
Imports System.Text
Imports LitJson

Public Class SyncManager

    ''' <summary>
    ''' Raised at the end of AsyncLoginCompleted, with success False and the exception text, or
    ''' Nothing when the download was cancelled without an error.
    ''' </summary>
    Public Event LoginCompleted(ByVal success As Boolean, ByVal err As String)
    ''' <summary>
    ''' Raised from HttpWebRequest callbacks, which run on thread-pool threads, so handlers that
    ''' touch UI must marshal back themselves. Each sync attempt that gets past
    ''' BeginGetRequestStream raises it once.
    ''' </summary>
    Public Event SyncCompleted(ByVal success As Boolean, ByVal err As String)

    ''' <summary>
    ''' Local store. GenerateSyncXML reads from it, and ParseSyncXML writes into it within one
    ''' transaction. It also holds Sync_LastSyncTime and the current default study category.
    ''' </summary>
    Private _customize As CustomizeSQL
    ''' <summary>
    ''' Holds the token and user id that AsyncLoginCompleted writes and GenerateAuthorizationHead
    ''' reads, so a login must finish before DoSync signs anything.
    ''' </summary>
    Private _config As Configuration

    Public Sub New(ByVal _cus As CustomizeSQL, ByVal _cfg As Configuration)
        _customize = _cus
        _config = _cfg
    End Sub

    ''' <summary>
    ''' The sync request in flight, set by DoSync and cleared when its response callback starts. The
    ''' login WebClient is never stored here, so CancelAllRequest cannot stop a login.
    ''' </summary>
    Private currentRequest As HttpWebRequest
    Public Sub CancelAllRequest()
        If currentRequest IsNot Nothing Then
            ' Aborting makes the pending callback's End call throw a WebException. That is not a
            ' ProtocolError, so the attempt ends in SyncCompleted(False, Nothing) from either
            ' callback.
            currentRequest.Abort()
            currentRequest = Nothing
        End If
    End Sub

    Public Sub DoLogin(ByVal username As String, ByVal password As String)
        ' The placeholders are replaced by plain text substitution. Escaping turns '@' into %40,
        ' so a username containing "@password" cannot be picked up by the next Replace.
        Dim url As String = "http://api.dictsync.example/api/v2/auth/authorize?username=@username&password=@password&client=windows&ver=@ver&productid=@productid&appid=YOUR_APP_ID"
        ' If(x, "") turns a Nothing argument into an empty query value instead of an exception.
        ' Product id is always 31; ProductVersion is inserted unescaped.
        url = url.Replace("@username", Uri.EscapeDataString(If(username, ""))).Replace("@password", Uri.EscapeDataString(If(password, ""))).Replace("@ver", Application.ProductVersion).Replace("@productid", 31.ToString)
        Dim client As New WebClient
        ' A Nothing proxy makes the client connect directly, skipping system proxy lookup.
        client.Proxy = Nothing
        AddHandler client.DownloadStringCompleted, AddressOf AsyncLoginCompleted
        client.DownloadStringAsync(New Uri(url))
    End Sub

    ''' <summary>
    ''' Walks the LitJson token stream instead of mapping an object. Any token whose value reads
    ''' "token" or "userid" (a key or a string value) takes the next token's value. For
    ''' {"token":"abc","userid":42}, Sync_Token becomes "abc" and Sync_UserId becomes "42". Success
    ''' is raised even when neither key appears, and then config stays unchanged.
    ''' </summary>
    Public Sub AsyncLoginCompleted(ByVal sender As Object, ByVal e As DownloadStringCompletedEventArgs)

        If e.Cancelled OrElse e.Error IsNot Nothing Then
            RaiseEvent LoginCompleted(False, If(e.Error IsNot Nothing, e.Error.ToString, Nothing))
            Return
        End If

        Try
            Dim s As String = e.Result
            Dim json As JsonReader = New JsonReader(s)
            While (json.Read)
                If json.Value IsNot Nothing Then
                    Dim prop As String = json.Value.ToString
                    Select Case prop
                        Case "token"
                            ' If the next token carries no value (for example an object start),
                            ' ToString throws and the catch reports failure.
                            json.Read()
                            _config.Sync_Token = json.Value.ToString()
                            Exit Select
                        Case "userid"
                            json.Read()
                            _config.Sync_UserId = json.Value.ToString()
                            Exit Select
                    End Select

                End If
            End While
            RaiseEvent LoginCompleted(True, Nothing)
        Catch ex As Exception
            RaiseEvent LoginCompleted(False, ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Finds a top-level window by its exact title: localized resource text plus a fixed suffix
    ''' that ends in two spaces. It then posts message &amp;H402 (WM_USER + 2) with zero parameters.
    ''' SendMessage waits until that window handles it.
    ''' </summary>
    Shared Sub SendMsgToListMng()
        Const WM_SYNCMSG As Integer = &H402
        Dim hwnd As Integer = SystemCtrl.FindWindow(Nothing, FrResource.GetText("ListMng.Text") + "西班牙语助手  ").ToInt32()
        If hwnd <> 0 Then
            SystemCtrl.SendMessage(hwnd, WM_SYNCMSG, 0, 0)
        End If
    End Sub


    ''' <summary>
    ''' Starts a chain of callbacks: BeginStartSyncRequest writes the body, SyncRequestFinishHandler
    ''' reads the reply, and ParseSyncXML applies it. The outcome is reported only through
    ''' SyncCompleted.
    ''' </summary>
    Public Function DoSync() As Boolean

        currentRequest = HttpWebRequest.Create("http://api.dictsync.example/api/v2/customize/sync")
        currentRequest.Method = "POST"
        ' The signature covers the path and query of this same URL string, so both must change
        ' together.
        Dim authorization As String = Me.GenerateAuthorizationHead("http://api.dictsync.example/api/v2/customize/sync")
        currentRequest.Headers.Add("Authorization", authorization)
        ' The request is passed as state, so the callbacks use this instance even after
        ' currentRequest is cleared or replaced.
        currentRequest.BeginGetRequestStream(AddressOf Me.BeginStartSyncRequest, currentRequest)

    End Function

    Private Sub BeginStartSyncRequest(asynchronousResult As IAsyncResult)


        Try
            If asynchronousResult.IsCompleted Then


                Dim req As HttpWebRequest = CType(asynchronousResult.AsyncState, HttpWebRequest)
                ' The XML is built here on the callback thread, so it reflects the store and
                ' Sync_LastSyncTime at send time, not when DoSync was called.
                Dim xml As String = Me.GenerateSyncXML()
                ' The XML travels as base64 of its UTF-8 bytes in the msg field of a key=value
                ' body.
                Dim base64str As String = System.Convert.ToBase64String(Encoding.UTF8.GetBytes(xml))
                Dim vars As String = "langid=" + FrDataBase.DBEnums.GetSoftSiteID(FrDataBase.DBEnums.TalnoViaProducts.Eshelper).ToString + "&device=windows&msg=" + base64str
                Dim reqStream As Stream = req.EndGetRequestStream(asynchronousResult)
                Dim buffer() As Byte = Encoding.UTF8.GetBytes(vars)
                reqStream.Write(buffer, 0, vars.Length)
                ' Closing the stream finishes the body; BeginGetResponse comes only after that.
                reqStream.Close()
                req.BeginGetResponse(AddressOf Me.SyncRequestFinishHandler, req)
            Else
                RaiseEvent SyncCompleted(False, Nothing)
            End If
        Catch ex As Exception
            RaiseEvent SyncCompleted(False, Nothing)
        End Try

    End Sub

    Private Sub SyncRequestFinishHandler(asynchronousResult As IAsyncResult)
        ' Cleared first, so CancelAllRequest has no effect once the reply is being read.
        currentRequest = Nothing
        If asynchronousResult.IsCompleted Then
            Dim request As HttpWebRequest = CType(asynchronousResult.AsyncState, HttpWebRequest)
            Try
                Dim myHttpWebResponse As HttpWebResponse = CType(request.EndGetResponse(asynchronousResult), HttpWebResponse)
                Dim reader As StreamReader = New StreamReader(myHttpWebResponse.GetResponseStream)
                Dim result As String = reader.ReadToEnd
                ' Closing the response frees its connection; the client keeps only two per server.
                reader.Close()
                ' Only a fully applied reply counts as success and notifies the list window. A
                ' False parse drops to the generic failure at the end.
                If ParseSyncXML(result) = True Then
                    RaiseEvent SyncCompleted(True, Nothing)
                    SendMsgToListMng()
                    Exit Sub
                End If
            Catch ex As WebException
                ' ProtocolError means the server answered with a non-success status. The error
                ' string is the enum name, for example 401 gives "Unauthorized". Other
                ' WebException statuses fall through to the final failure.
                If ex.Status = WebExceptionStatus.ProtocolError Then
                    Dim errcode As HttpStatusCode = CType(ex.Response, HttpWebResponse).StatusCode
                    Dim errstring As String = errcode.ToString
                    RaiseEvent SyncCompleted(False, errstring)
                    Exit Sub
                End If
            Catch ex As Exception
                RaiseEvent SyncCompleted(False, ex.ToString)
                Exit Sub
            End Try
        End If
        RaiseEvent SyncCompleted(False, Nothing)
    End Sub


    ''' <summary>
    ''' Builds "QYN " plus base64 of a JSON object holding token, userid and the HMAC of the URL's
    ''' path and query. For the sync URL, the signed text is "/api/v2/customize/sync".
    ''' </summary>
    Private Function GenerateAuthorizationHead(ByVal url As String) As String
        Dim requestUri As New Uri(url)
        Dim urlSign As String = HMACSHA1Encrypt(requestUri.PathAndQuery)
        Dim authjson As String = "{""token"":""" + _config.Sync_Token + """,""userid"":""" + _config.Sync_UserId + """,""urlsign"":""" + urlSign + """}"
        Return "QYN " + System.Convert.ToBase64String(Encoding.UTF8.GetBytes(authjson))
    End Function

    ''' <summary>
    ''' HMAC-SHA1 keyed with the UTF-8 bytes of a fixed key. The 20-byte hash comes back as a
    ''' 28-character base64 string.
    ''' </summary>
    Public Shared Function HMACSHA1Encrypt(ByVal encryptText As String) As String
        Dim encryptKey As String = "YOUR_HMAC_KEY"
        Dim hmac As New System.Security.Cryptography.HMACSHA1(Encoding.UTF8.GetBytes(encryptKey))
        Dim hashBytes As Byte() = hmac.ComputeHash(Encoding.UTF8.GetBytes(encryptText))
        Return Convert.ToBase64String(hashBytes)
    End Function

    ''' <summary>
    ''' Applies a server reply in this order: categories, then study lists, annotations and custom
    ''' words, all inside one store transaction. Any exception, including a missing required
    ''' attribute read by ReadCategoryItem or ReadXMLItem, makes it return False.
    ''' </summary>
    Public Function ParseSyncXML(ByVal s As String) As Boolean
        Try
            Dim doc As New XmlDocument()
            ' With no resolver, a DOCTYPE in the reply cannot make the parser fetch external
            ' resources.
            doc.XmlResolver = Nothing
            doc.LoadXml(s)
            Dim nodes As XmlNodeList = doc.SelectNodes("/EudicSync/StudyCategory/CategoryItem")
            ' The sync time moves on only once every item is saved, so a failed reply is asked for again.
            Dim serverTime As Long = SyncItemBase.DateTimeFromPTime(doc.SelectSingleNode("/EudicSync").Attributes("serverTimestamp").Value.ToString).ToFileTimeUtc()
            ' A missing root element or serverTimestamp attribute throws above, before any item is
            ' saved.
            _customize.SqlBeginTransaction()
            For Each singlenode As XmlNode In nodes
                Dim item As StudyCategoryItemSQL = ReadCategoryItem(doc, singlenode)
                _customize.SqlSaveCategoryItem(item, False)
            Next
            ' Runs after every category item is saved and before any list item is read.
            _customize.EmptyStudyListCategoryCache()
            nodes = doc.SelectNodes("/EudicSync/StudyLists/CustomizeListItem")
            Dim itemx As CustomizeListItemSQL
            For Each singlenode As XmlNode In nodes
                itemx = Me.ReadXMLItem(doc, singlenode)
                ' Study-list items need both a word and a category tag. categoryTag is optional in
                ' ReadXMLItem, so items without it are skipped here.
                If String.IsNullOrEmpty(itemx.Word) OrElse String.IsNullOrEmpty(itemx.CategoryTagLine) Then Continue For
                _customize.SqlSaveStudyListItem(itemx, False)
            Next

            nodes = doc.SelectNodes("/EudicSync/Annotations/CustomizeListItem")
            For Each singlenode As XmlNode In nodes
                itemx = Me.ReadXMLItem(doc, singlenode)
                If String.IsNullOrEmpty(itemx.Word) Then Continue For
                _customize.SqlSaveAnnoListItem(itemx, False)
            Next

            nodes = doc.SelectNodes("/EudicSync/CustomWords/CustomizeListItem")
            For Each singlenode As XmlNode In nodes
                itemx = Me.ReadXMLItem(doc, singlenode)
                If String.IsNullOrEmpty(itemx.Word) Then Continue For

                _customize.SqlSaveCustomWordItem(itemx, False)
            Next
            _customize.SqlEndTransaction()
            ' Stored as a UTC FILETIME count; GenerateSyncXML turns it back with FromFileTimeUtc.
            _customize.Sync_LastSyncTime = serverTime
            Return True
        Catch ex As Exception
            _customize.SqlEndTransaction()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Fills a fixed template: the last sync time goes into the root attribute, and the four empty
    ''' containers receive categories, study lists, annotations and custom words in that order. The
    ''' container names match the paths that ParseSyncXML selects.
    ''' </summary>
    Public Function GenerateSyncXML() As String
        Dim doc As New XmlDocument()
        Dim defaulttpl As String = "<?xml version=""1.0"" encoding=""UTF-8""?><EudicSync version=""1.0"" lastSyncTimestamp=""@lastSyncTime""><StudyCategory/><StudyLists/><Annotations/><CustomWords/></EudicSync>"
        defaulttpl = defaulttpl.Replace("@lastSyncTime", SyncItemBase.PTimeFromDateTime(DateTime.FromFileTimeUtc(_customize.Sync_LastSyncTime)))
        doc.LoadXml(defaulttpl)

        Dim cur As XmlNode = doc.SelectSingleNode("/EudicSync/StudyCategory")
        Dim categorylist As List(Of StudyCategoryItemSQL) = _customize.SqlGetAllCategoryList()
        ' Only categories flagged LocalUpdate are written. WriteXMLItem, by contrast, writes every
        ' non-Nothing list item it is given.
        WriteCategoryItem(doc, cur, categorylist)

        cur = doc.SelectSingleNode("/EudicSync/StudyLists")
        Dim studylist As List(Of CustomizeListItemSQL) = _customize.StudyList(True)
        WriteXMLItem(doc, cur, studylist)

        cur = doc.SelectSingleNode("/EudicSync/Annotations")
        Dim annolist As List(Of CustomizeListItemSQL) = _customize.AnnoList(True)
        WriteXMLItem(doc, cur, annolist)

        cur = doc.SelectSingleNode("/EudicSync/CustomWords")
        Dim cuswordlist As List(Of CustomizeListItemSQL) = _customize.CusWordList(True)
        WriteXMLItem(doc, cur, cuswordlist)

        Return doc.InnerXml
    End Function

    ''' <summary>
    ''' name, id, addTimeP, deleted and serverTimestamp are required. A missing one makes
    ''' GetNamedItem return Nothing, and .Value throws. A non-numeric id throws FormatException.
    ''' </summary>
    Private Function ReadCategoryItem(ByVal doc As XmlDocument, ByVal node As XmlNode) As StudyCategoryItemSQL
        Dim item As New StudyCategoryItemSQL()
        With item
            .Name = node.Attributes.GetNamedItem("name").Value
            .CategoryId = Convert.ToInt64(node.Attributes.GetNamedItem("id").Value)
            .ItemAddtime = SyncItemBase.DateTimeFromPTime(node.Attributes.GetNamedItem("addTimeP").Value)
            .Tombstone = node.Attributes.GetNamedItem("deleted").Value
            .ServerTimestamp = SyncItemBase.DateTimeFromPTime(node.Attributes.GetNamedItem("serverTimestamp").Value)
            ' Any value of "default", even an empty one, changes the store's current default
            ' category while reading, before the item is saved. If several items carry it, the
            ' last one wins.
            If node.Attributes.GetNamedItem("default") IsNot Nothing Then
                _customize.CurrentDefaultStudyCategory = .CategoryId
            End If

        End With
        Return item

    End Function


    ''' <summary>
    ''' Mirrors ReadCategoryItem's attributes and adds syncId and localTimestamp. "default" is
    ''' written as "1" only for the category matching the store's current default.
    ''' </summary>
    Private Sub WriteCategoryItem(ByVal doc As XmlDocument, ByVal thisNode As XmlNode, ByVal list As List(Of StudyCategoryItemSQL))
        For Each item As StudyCategoryItemSQL In list
            If item.LocalUpdate Then
                Dim xml_level As XmlElement = doc.CreateElement("CategoryItem")
                thisNode.AppendChild(xml_level)
                xml_level.SetAttribute("name", item.Name)
                xml_level.SetAttribute("id", item.CategoryId)
                xml_level.SetAttribute("addTimeP", SyncItemBase.PTimeFromDateTime(item.ItemAddtime))
                If item.CategoryId = _customize.CurrentDefaultStudyCategory Then xml_level.SetAttribute("default", "1")
                xml_level.SetAttribute("syncId", item.SyncId)
                xml_level.SetAttribute("deleted", CType(item.Tombstone, Integer).ToString())
                xml_level.SetAttribute("serverTimestamp", SyncItemBase.PTimeFromDateTime(item.ServerTimestamp))
                xml_level.SetAttribute("localTimestamp", SyncItemBase.PTimeFromDateTime(item.LocalTimestamp))
            End If
        Next
    End Sub

    ''' <summary>
    ''' word, addTimeP, deleted and serverTimestamp are required. Every other attribute is optional
    ''' and leaves the item's own default when absent.
    ''' </summary>
    Private Function ReadXMLItem(ByVal doc As XmlDocument, ByVal node As XmlNode) As CustomizeListItemSQL
        Dim item As New CustomizeListItemSQL()
        With item
            .Word = node.Attributes.GetNamedItem("word").Value
            .ItemAddtime = SyncItemBase.DateTimeFromPTime(node.Attributes.GetNamedItem("addTimeP").Value)
            .Tombstone = node.Attributes.GetNamedItem("deleted").Value
            .ServerTimestamp = SyncItemBase.DateTimeFromPTime(node.Attributes.GetNamedItem("serverTimestamp").Value)
            If node.Attributes.GetNamedItem("itemType") IsNot Nothing Then
                .dbidx.RecordType = CType(CInt(node.Attributes.GetNamedItem("itemType").Value), FrDataBase.DBEnums.RecordItem_TYPE)
            End If
            If node.Attributes.GetNamedItem("categoryTag") IsNot Nothing Then
                .CategoryTagLine = node.Attributes.GetNamedItem("categoryTag").Value
            End If
            If node.Attributes.GetNamedItem("fakeRecordId") IsNot Nothing Then
                .dbidx.RecordId = node.Attributes.GetNamedItem("fakeRecordId").Value
            End If
            If node.Attributes.GetNamedItem("fakeLibId") IsNot Nothing Then
                .dbidx.LibID = node.Attributes.GetNamedItem("fakeLibId").Value
            End If
            If node.Attributes.GetNamedItem("rating") IsNot Nothing Then
                .Rating = node.Attributes.GetNamedItem("rating").Value
            End If
            If node.Attributes.GetNamedItem("note") IsNot Nothing Then
                .Note = node.Attributes.GetNamedItem("note").Value
            End If
            If node.Attributes.GetNamedItem("userexp") IsNot Nothing Then
                .userExp = node.Attributes.GetNamedItem("userexp").Value
            End If
            If node.Attributes.GetNamedItem("hl") IsNot Nothing Then
                ' Text that is not valid base64 is ignored, and HighlightLine keeps its default.
                Try
                    .HighlightLine = System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(node.Attributes.GetNamedItem("hl").Value))
                Catch ex As Exception
                End Try
            End If
        End With
        Return item
    End Function


    ''' <summary>
    ''' userexp, note and hl are written only when non-empty; all other attributes are always
    ''' written. As a result, ReadXMLItem leaves those three unset on a round trip.
    ''' </summary>
    Private Sub WriteXMLItem(ByVal doc As XmlDocument, ByVal thisNode As XmlNode, ByVal list As List(Of CustomizeListItemSQL))
        For Each item As CustomizeListItemSQL In list
            If item IsNot Nothing Then
                Dim xml_level As XmlElement = doc.CreateElement("CustomizeListItem")
                thisNode.AppendChild(xml_level)
                xml_level.SetAttribute("word", item.Word)
                xml_level.SetAttribute("itemType", CType(item.dbidx.RecordType, Integer))
                xml_level.SetAttribute("addTimeP", SyncItemBase.PTimeFromDateTime(item.ItemAddtime))
                xml_level.SetAttribute("rating", item.Rating)
                xml_level.SetAttribute("categoryTag", item.CategoryTagLine)
                xml_level.SetAttribute("fakeRecordId", item.dbidx.RecordId)
                xml_level.SetAttribute("fakeLibId", item.dbidx.LibID)
                If Not String.IsNullOrEmpty(item.userExp) Then
                    xml_level.SetAttribute("userexp", item.userExp)
                End If
                If Not String.IsNullOrEmpty(item.Note) Then
                    xml_level.SetAttribute("note", item.Note)
                End If
                If Not String.IsNullOrEmpty(item.HighlightLine) Then
                    ' Encoded as base64 of UTF-8 to match the decoding in ReadXMLItem. For
                    ' example, "ab" is written as "YWI=".
                    xml_level.SetAttribute("hl", System.Convert.ToBase64String(Encoding.UTF8.GetBytes(item.HighlightLine)))
                End If
                xml_level.SetAttribute("syncId", item.SyncId)
                xml_level.SetAttribute("deleted", CType(item.Tombstone, Integer).ToString())
                xml_level.SetAttribute("serverTimestamp", SyncItemBase.PTimeFromDateTime(item.ServerTimestamp))
                xml_level.SetAttribute("localTimestamp", SyncItemBase.PTimeFromDateTime(item.LocalTimestamp))
            End If

        Next
    End Sub


End Class
