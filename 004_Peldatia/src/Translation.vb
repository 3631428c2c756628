' Translates text in the background through a bridge service. A request is built from a language
' pair and run on a pool thread through a delegate, and the finished OnlineDicData is delivered by
' the OnGotExplainAsync event. StartTranslate resolves the language pair, and Translate wraps the
' network work and turns any exception into an error message. DoTranslateAsync does the fetch
' itself, reusing the cached transConfig across calls under a lock. ParseJSresult reads a JSON
' reply token by token, and SplitLine cuts long input into sentence-ended chunks near MAX_LEN
' characters.
Imports System.Net
Imports System.Text
Imports System.Web.HttpUtility
Imports System.IO.Compression
Imports System.Web.Security
Imports Peldatia.Quavefen

Public Class Translation
    Public Enum TranslateLanguages
        NtoZhCN = 0
        NtoZhTW = 1
        ZhtoN = 2
        NtoEng = 3
        EngToN = 4
        Auto = 5
    End Enum
    Dim TranslateLangId() As String = _
        {"src_lang=auto&dest_lang=zh-CN", _
        "src_lang=auto&dest_lang=zh-TW", _
    "src_lang=auto&dest_lang=@native", _
    "src_lang=auto&dest_lang=en", _
    "src_lang=en&dest_lang=@native", _
    "src_lang=auto&dest_lang=auto"}

    Private Shared URL_TranslationBridgeRequest As String = "http://api.dict-bridge.example/api/v2/translation/getconfig"
    Private Shared URL_TranslationBridgeResponse As String = "http://api.dict-bridge.example/api/v2/translation/parseresult"
    Private Shared NativeLang As String = "es"

    ''' <summary>
    ''' Maps each language choice to the source and target codes sent to the bridge; ZhtoN and
    ''' EngToN target NativeLang. A value outside the enum leaves both ByRef arguments unchanged.
    ''' </summary>
    Public Sub GetSrcAndDestLangs(ByVal lang As TranslateLanguages, ByRef srclang As String, ByRef destlang As String)
        Select Case lang
            Case TranslateLanguages.NtoZhCN
                srclang = "auto"
                destlang = "zh-CN"
            Case TranslateLanguages.NtoZhTW
                srclang = "auto"
                destlang = "zh-TW"
            Case TranslateLanguages.ZhtoN
                srclang = "auto"
                destlang = Translation.NativeLang
            Case TranslateLanguages.NtoEng
                srclang = "auto"
                destlang = "en"
            Case TranslateLanguages.EngToN
                srclang = "en"
                destlang = Translation.NativeLang
            Case TranslateLanguages.Auto
                srclang = "auto"
                destlang = "auto"
        End Select
    End Sub


    Dim req As WebRequest

    Public Delegate Sub OnGotExplainAsyncEventHandler(ByVal exp As FrDataBase.OnlineDicData)
    Public Event OnGotExplainAsync As OnGotExplainAsyncEventHandler
    Const MAX_LEN As Integer = 490

    Private Delegate Sub TranslateDelegate(ByVal s As FrDataBase.OnlineDicData, ByVal srcLang As String, ByVal destLang As String)

    Public Sub StartTranslate(ByVal s As String, ByVal Lang As TranslateLanguages)
        Dim data As FrDataBase.OnlineDicData = New FrDataBase.OnlineDicData(-999, Nothing, s, False)
        StartTranslate(data, Lang)
    End Sub

    Public Sub StartTranslate(ByVal s As FrDataBase.OnlineDicData, ByVal Lang As TranslateLanguages)
        Dim srcLang, destLang As String
        Dim tn As New TranslateDelegate(AddressOf Translate)
        ' Auto is resolved here from the text itself: text that SystemCtrl.isChineseLine accepts
        ' goes to NativeLang and anything else to simplified Chinese, so GetSrcAndDestLangs never
        ' receives Auto from this overload.
        If Lang = TranslateLanguages.Auto Then
            If SystemCtrl.isChineseLine(s.Word) Then
                Lang = TranslateLanguages.ZhtoN
            Else
                Lang = TranslateLanguages.NtoZhCN
            End If
        End If
        GetSrcAndDestLangs(Lang, srcLang, destLang)
        ' BeginInvoke runs Translate on a thread-pool thread with no callback, so
        ' OnGotExplainAsync handlers run on that worker thread, not the caller's.
        tn.BeginInvoke(s, srcLang, destLang, Nothing, Nothing)
    End Sub


    ''' <summary>
    ''' Passes the language codes through untouched, skipping the Auto resolution of the other
    ''' overloads.
    ''' </summary>
    Public Sub StartTranslate(ByVal s As String, ByVal srcLang As String, ByVal destLang As String)
        Dim tn As New TranslateDelegate(AddressOf Translate)
        Dim data As FrDataBase.OnlineDicData = New FrDataBase.OnlineDicData(-999, Nothing, s, False)
        tn.BeginInvoke(data, srcLang, destLang, Nothing, Nothing)
    End Sub

    Private Sub Translate(ByVal s As FrDataBase.OnlineDicData, ByVal srcLang As String, ByVal destLang As String)
        Try
            s.Word = s.Word.Replace(System.Environment.NewLine, "¿")
            If s.Word Is Nothing Then RaiseEvent OnGotExplainAsync(Nothing)
            s.Explain = DoTranslateAsync(s.Word, srcLang, destLang)

            s.HasExplain = True
        Catch ex As Exception
            ' Any exception from the network, the encoding lookup or the JSON mapping lands here
            ' and stores the localized error text while HasExplain keeps its earlier value; the
            ' event below fires with the same object after success or failure.
            s.Explain = FrResource.GetText("Parler.TransError")
        End Try
        RaiseEvent OnGotExplainAsync(s)
    End Sub

    Private Function SignedUrl(ByVal para As String) As String
        ' Wraps the parameter string in fixed text and hashes it with SHA1, which
        ' HashPasswordForStoringInConfigFile returns as hex, then appends the hash plus a fixed
        ' suffix as the t parameter.
        Dim myid As String = "FormsAuthentication" & para & "SHA1"
        Dim sha1 As String = FormsAuthentication.HashPasswordForStoringInConfigFile(myid, "SHA1")
        para = para & "&t=" & sha1 & "CF9"
        Return para
    End Function

    Public Const TRANS_NOTE As String = "（该解释未经过人工核对，仅供参考）"
    Public Const TRANS_NOTE_HTML As String = "<br /><span class=""txtDisabled"">提示：该解释未经过人工核对，仅供参考</span><br />"

    ''' <summary>
    ''' Fetches a config from the bridge when none is cached or its version differs from
    ''' localTranslationVersion. It then calls the endpoint the config describes, has the bridge
    ''' parse the raw reply, and returns the parsed text. transConfig is one field shared by
    ''' every call, so one call at a time fills and uses it.
    ''' </summary>
    Private Function DoTranslateAsync(ByVal line As String, ByVal srcLang As String, ByVal destLang As String) As String

        Dim web As New GZipWebClient
        ' A Nothing proxy makes WebClient connect directly, bypassing any system proxy settings.
        web.Proxy = Nothing
        Dim result As String
        Dim UpdateRequired As Boolean
        Dim srcResult As String
        ' The lock covers reading and refreshing transConfig and the request made with it, so
        ' concurrent translations run this part one at a time; only the final parse call to the
        ' bridge happens outside it.
        SyncLock Me
            If transConfig IsNot Nothing AndAlso transConfig.version = Me.localTranslationVersion Then
                UpdateRequired = False
            Else
                UpdateRequired = True
            End If
            ' On a refresh the bridge receives the text and languages and answers with a JSON
            ' config whose url, postBody, method, encoding and headers are used as returned.
            If UpdateRequired Then
                Dim postString As String = "src_lang=@srclang&dest_lang=@destlang&trans_text=@text&appid=@appid&applang=@applang"
                postString = postString.Replace("@srclang", srcLang) _
                        .Replace("@destlang", destLang) _
                        .Replace("@text", UrlEncode(line)) _
                        .Replace("@appid", "YOUR_APP_ID") _
                        .Replace("@applang", NativeLang)
                web.Encoding = System.Text.Encoding.UTF8
                result = web.UploadString(URL_TranslationBridgeRequest, postString)
                transConfig = LitJson.JsonMapper.ToObject(Of Global.Quavefen.LibWeb.Models.Api.TranslationConfig)(result)
            Else
                ' With a cached config of the expected version, only url and postBody are
                ' rewritten for this line; encoding, httpMethod and headers keep the values from
                ' the last fetched config.
                transConfig.url = "http://translate.google.com/translate_a/t"
                transConfig.postBody = "client=t&text=@text&hl=en&psl=@applang&sl=@srclang&tl=@destlang&multires=1&prev=btn&ssel=0&tsel=0&sc=1" _
                .Replace("@text", UrlEncode(line)) _
                .Replace("@applang", NativeLang) _
                        .Replace("@srclang", srcLang) _
                        .Replace("@destlang", destLang)
            End If


            Dim web2 As New GZipWebClient
            web2.Proxy = Nothing
            ' GetEncoding throws for an unknown name, which ends in the Catch in Translate.
            web2.Encoding = System.Text.Encoding.GetEncoding(transConfig.encoding)
            ' headKey and headValue are paired by index, so headValue needs at least as many
            ' entries as headKey.
            For i As Integer = 0 To transConfig.headKey.Count - 1
                web2.Headers(transConfig.headKey(i)) = transConfig.headValue(i)
            Next
            If transConfig.httpMethod = "POST" Then
                srcResult = web2.UploadString(transConfig.url, transConfig.postBody)
            Else
                srcResult = web2.DownloadString(transConfig.url)
            End If
        End SyncLock
        web.Encoding = System.Text.Encoding.UTF8
        ' The raw reply is URL-encoded and posted back for parsing, and the transResult of the
        ' returned JSON becomes the explanation text.
        result = web.UploadString(URL_TranslationBridgeResponse, "result=" & UrlEncode(srcResult))
        Dim transResult As Global.Quavefen.LibWeb.Models.Api.TranslationResult = LitJson.JsonMapper.ToObject(Of Global.Quavefen.LibWeb.Models.Api.TranslationResult)(result)
        Return transResult.transResult
    End Function

    ''' <summary>
    ''' Compared with the version in a fetched config; a config carrying any other version is
    ''' fetched again on every call.
    ''' </summary>
    Private localTranslationVersion As Integer = 1
    Private transConfig As Global.Quavefen.LibWeb.Models.Api.TranslationConfig

    Private Function ParseJSresult(ByVal s As String) As String
        ' Walks the tokens in order instead of mapping to an object: the token after a
        ' translatedText value is HTML-decoded and returned at once, and a responseStatus other
        ' than 200 stops with an error text. For example, a status of 200 followed later by
        ' translatedText yields that text, and reaching the end without translatedText yields the
        ' error text.
        Dim r As New LitJson.JsonReader(s)
        While r.Read
            If r.Value IsNot Nothing Then
                Dim key As String = r.Value.ToString
                If key = "translatedText" Then
                    r.Read()
                    Return (HtmlDecode(r.Value.ToString))
                ElseIf key = "responseStatus" Then
                    r.Read()
                    If r.Value.ToString <> "200" Then
                        Return FrResource.GetText("Parler.TransError2")
                    End If
                End If
            End If
        End While
        Return FrResource.GetText("Parler.TransError2")
    End Function

    ''' <summary>
    '''将要查的字符串分成小于MAX_LEN的字符数组
    ''' </summary>
    ''' <param name="s"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function SplitLine(ByVal s As String) As String()
        ' Input is trimmed first, so the length checks use the trimmed text; 490 characters or
        ' fewer come back as a single element.
        s = s.Trim
        If s.Length <= MAX_LEN Then
            Return New String() {s}
        Else
            Dim splitChar As String = ".。"
            Dim lines As New List(Of String)
            ' Scanning starts at index MAX_LEN, which exists because the text is longer than
            ' MAX_LEN, and walks backwards looking for a full stop. For example, in a
            ' 1000-character text whose last full stop at or before index 490 is at index 300, the
            ' first chunk has 301 characters, and the trimmed rest is scanned again.
            Dim i As Integer = MAX_LEN
            Do While True
                If splitChar.Contains(s(i)) Then
                    i += 1
                    lines.Add(s.Substring(0, i))
                    s = s.Remove(0, i).Trim
                    If s.Length > MAX_LEN Then
                        i = MAX_LEN
                        splitChar = ".。"
                    Else
                        lines.Add(s)
                        Return lines.ToArray
                    End If
                Else
                    ' A carriage return passed during the backward scan adds a separate NewLine
                    ' entry to the result.
                    If s(i) = vbCr Then
                        lines.Add(Environment.NewLine)
                    End If
                End If
                i -= 1
                If i < 0 Then
                    ' If no full stop was found, a space is added to the split characters and the
                    ' scan restarts at MAX_LEN; if there is no space either, the text cannot be
                    ' cut and Nothing is returned.
                    If s.Substring(0, MAX_LEN).Contains(" ") Then
                        splitChar = splitChar & " "
                        i = MAX_LEN
                        Continue Do
                    Else

                        Return Nothing
                    End If
                End If
            Loop
        End If
    End Function

End Class
