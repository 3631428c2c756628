Option Explicit On
Option Strict On
Imports System.Text
Imports System.Net
Imports HtmlAgilityPack


''' <summary>
''' Parses online dictionary responses using settings taken from XML metadata. ParseExplain takes
''' the raw response in Explain and routes it by LibID to a site-specific parser. That parser
''' rewrites Explain into display HTML, and the outcome is then cached.
''' </summary>
Public Class OnlineDataOutput
    Implements IDisposable

    ''' <summary>
    ''' Capacity handed to the cache constructor.
    ''' </summary>
    Private Const MAX_CACHE_SIZE As Integer = 50

    ''' <summary>
    ''' ParseExplain stores the processed explanation with its word after each lookup. It stores
    ''' Nothing when no explanation was found, so misses are cached too.
    ''' </summary>
    Public data_Cache As FrDataBase.Cache(Of String, String)
#Region "Networking"
    Public webReq As WebRequest
    Public dataEncoding As System.Text.Encoding
    ''' <summary>
    ''' 查询语句
    ''' </summary>
    ''' <remarks></remarks>
    Public URL_GETExp As String
    ''' <summary>
    ''' Placeholder that the Hudong and DictCn parsers replace with the encoded headword inside the
    ''' base HTML template.
    ''' </summary>
    Public Const URL_WORD_PLACE As String = "@word"
    Private Base_Html As String

#End Region
#Region "数据解析"
#Region "速查"
    Public CurrentUuid_Data As String
    Public CurrentUuid_List As String
#End Region
#End Region
#Region "线上字典信息"
    Public Avaliable As Boolean
    Public Const TresorOffline_LibId As Integer = 1020
    ''' <summary>
    ''' Base id for the routing in ParseExplain, where each other source is an offset from it.
    ''' </summary>
    Public Const TresorOnline_LibId As Integer = 20001
    Public Const TresorRegSettingKey As String = "tresor_idx"
#End Region
    ''' <summary>
    ''' A missing metadata node raises inside the Try and sets Avaliable to False. Because the cache
    ''' is created after the encoding lookup, an earlier failure leaves data_Cache as Nothing.
    ''' </summary>
    Public Sub New(ByRef _xml_meta As String)
        Dim xml As New Xml.XmlDocument
        Try
            xml.LoadXml(_xml_meta)
            Me.URL_GETExp = xml.SelectSingleNode("/EuDic/OnlineDic/URL_GetExp").InnerText
            Me.Base_Html = xml.SelectSingleNode("/EuDic/OnlineDic/base_html").InnerText
            Me.dataEncoding = System.Text.Encoding.GetEncoding(xml.SelectSingleNode("/EuDic/OnlineDic/@Encoding").InnerText)
            Me.data_Cache = New FrDataBase.Cache(Of String, String)(MAX_CACHE_SIZE)
            Me.Avaliable = True
        Catch ex As Exception
            Me.Avaliable = False
        End Try

    End Sub

    Public Function ParseExplain(ByRef exp As FrDataBase.OnlineDicData) As Boolean
        Try
            ' Ids route as follows: 20001 goes to Tresor; 20010, 20014, 20015, 20016 and 20018 go
            ' to Wiki; 20011 goes to Hudong; 20012 goes to Baidu; 20013 goes to DictCn. Any other
            ' id keeps its previous HasExplain value and is still cached.
            Select Case exp.LibID
                Case TresorOnline_LibId
                    exp.HasExplain = Me.ParseExplain_TresorFr(exp)
                Case TresorOnline_LibId + 9 _
                    , TresorOnline_LibId + 13 _
                    , TresorOnline_LibId + 14 _
                    , TresorOnline_LibId + 15 _
                    , TresorOnline_LibId + 17
                    exp.HasExplain = Me.ParseExplain_Wiki(exp)
                Case TresorOnline_LibId + 10
                    exp.HasExplain = Me.ParseExplain_Hudong(exp)
                Case TresorOnline_LibId + 11
                    exp.HasExplain = Me.ParseExplain_Baidu(exp)
                Case TresorOnline_LibId + 12
                    exp.HasExplain = Me.ParseExplain_DictCn(exp)
            End Select
            If exp.HasExplain Then
                data_Cache.Add(exp.Explain, exp.Word)
            Else
                data_Cache.Add(Nothing, exp.Word)
            End If
            Return exp.HasExplain
        Catch ex As Exception
            exp.HasExplain = False
            Return False
        End Try
    End Function

#Region "ParseExplain"

    ''' <summary>
    ''' A hit needs the contentbox div, and the French not-found text inside it counts as a miss.
    ''' </summary>
    Private Function ParseExplain_TresorFr(ByRef data As FrDataBase.OnlineDicData) As Boolean
        Dim doc As New HtmlAgilityPack.HtmlDocument
        doc.LoadHtml(data.Explain)
        Dim result As HtmlNode = doc.DocumentNode.SelectSingleNode("//div[@id='contentbox']")

        If result IsNot Nothing AndAlso Not result.InnerHtml.Contains("Cette forme est introuvable") Then
            data.Explain = Me.Base_Html & result.InnerHtml
            ' The stored setting, defaulting to six zeros, is spliced in as the contents of a
            ' JavaScript array literal.
            Dim js As String = SystemCtrl.RegReadData_User("Software\Francophonie\Eshelper\Miscellaneous", Me.TresorRegSettingKey, "0,0,0,0,0,0").ToString
            data.Script = "var tlf_optidx = [@tlfoptidx]; tlfHighlight(true);".Replace("@tlfoptidx", js)
            Return True
        End If
        Return False
    End Function

    Private Function ParseExplain_Wiki(ByRef data As FrDataBase.OnlineDicData) As Boolean

        ' Page-missing notices in French, simplified Chinese, traditional Chinese and English
        ' count as a miss before any parsing.
        If data.Explain.Contains("Créez l'article «") OrElse data.Explain.Contains("您可以新建这个页面") OrElse data.Explain.Contains("您可以新建這個頁面") OrElse data.Explain.Contains("You may create the page """) Then
            Return False
        End If

        Dim doc As New HtmlAgilityPack.HtmlDocument
        doc.LoadHtml(data.Explain)
        Dim result As HtmlNode = doc.GetElementbyId("content_wrapper")
        If result IsNot Nothing Then
            data.Explain = result.InnerHtml
            data.Explain = data.Explain.Replace("href=""/wiki/", "href=""oln://")
            data.Explain = data.Explain.Replace("href=""http://", "target=""_blank"" href=""http://")
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' The response is XML. Explain becomes the bare template before the flag is checked, so a miss
    ''' leaves the template in Explain. Once the flag is true, the result is True even if no
    ''' summary, title or image is found.
    ''' </summary>
    Private Function ParseExplain_Hudong(ByRef data As FrDataBase.OnlineDicData) As Boolean
        Dim xml As New Xml.XmlDocument
        Dim xnode As Xml.XmlNode
        xml.LoadXml(data.Explain)
        data.Explain = Me.Base_Html
        xnode = xml.SelectSingleNode("/response/flag")
        If xnode Is Nothing OrElse xnode.InnerText <> "true" Then
            Return False
        Else
            xnode = xml.SelectSingleNode("/response/summary")
            If xnode IsNot Nothing Then
                data.Explain = Me.Base_Html.Replace("@exp", WebUtility.HtmlEncode(xnode.InnerText))
                Debug.WriteLine(data.Explain)
            End If
            xnode = xml.SelectSingleNode("/response/doctitle")
            If xnode IsNot Nothing Then
                data.Explain = data.Explain.Replace(OnlineDataOutput.URL_WORD_PLACE, WebUtility.HtmlEncode(xnode.InnerText))
            End If

            xnode = xml.SelectSingleNode("/response/firstimg")
            ' The literal text null means no image is available.
            If xnode IsNot Nothing AndAlso xnode.InnerText <> "null" Then
                Dim imgHtml As String = "<div style=""float:left;padding:0 10px 0 5px""><img src=""@img"" /></div>"
                data.Explain = data.Explain.Replace("<!--img-->", imgHtml.Replace("@img", WebUtility.HtmlEncode(xnode.InnerText)))
            End If
        End If
        Return True
    End Function

    Public Function ParseExplain_Baidu(ByRef data As FrDataBase.OnlineDicData) As Boolean
        If data.Explain.Contains("未找到和您的关键词") Then
            Return False
        End If
        Dim doc As New HtmlAgilityPack.HtmlDocument
        doc.LoadHtml(data.Explain)
        ' Cleared so that when neither the cn nor the en element exists, the check below reports a
        ' miss.
        data.Explain = Nothing

        Dim nodeCn As HtmlNode = doc.GetElementbyId("cn")
        If nodeCn IsNot Nothing Then
            data.Explain = nodeCn.InnerHtml
        End If
        Dim nodeEn As HtmlNode = doc.GetElementbyId("en")
        If nodeEn IsNot Nothing Then
            data.Explain &= nodeEn.InnerHtml
        End If
        ' In VB a string equals Nothing when it is empty, so empty content also counts as a miss.
        If data.Explain = Nothing Then
            Return False
        Else
            ' h2 blocks are dropped and h3 blocks become rules. Class attributes are then turned
            ' into inline styles.
            data.Explain = RemoveTag(data.Explain, "<h2", "</h2>", Nothing)
            data.Explain = RemoveTag(data.Explain, "<h3", "</h3>", "<hr>")
            data.Explain = data.Explain.Replace("class=""title""", "style=""font-weight:bold;""")
            data.Explain = data.Explain.Replace("class=""distance""", "style=""line-height:0.85em;""")
            data.Explain = data.Explain.Replace("class=""lin""", "style=""float:left;line-height:1.3em;""")
            data.Explain = data.Explain.Replace("class=""lic""", "style=""line-height:1.3em;margin-bottom:0.7em;overflow:hidden;padding-left:0.3em;""")
            data.Explain = data.Explain.Replace("class=""highlight""", "style=""color:#266EFE;""")
            Return True
        End If
    End Function

    Public Function ParseExplain_DictCn(ByRef data As FrDataBase.OnlineDicData) As Boolean
        Dim xml As New Xml.XmlDocument
        xml.LoadXml(data.Explain)
        ' Explain already holds the template when a Not Found definition returns False.
        data.Explain = Me.Base_Html
        Dim def As String = Me.GetXmlNodeText(xml, "/dict/def")
        If def = "Not Found" Then
            Return False
        End If
        Dim word As String = GetXmlNodeText(xml, "/dict/key")
        Dim phon As String = GetXmlNodeText(xml, "/dict/pron")
        Dim sent_orig As Xml.XmlNodeList = xml.SelectNodes("/dict/sent/orig")
        Dim sent_trans As Xml.XmlNodeList = xml.SelectNodes("/dict/sent/trans")
        Dim sent As String
        If sent_orig IsNot Nothing Then
            Dim sent_temp As String = "<li>@line<br /><span class=""exp"">@trans</span></li>"
            For i As Integer = 0 To sent_orig.Count - 1
                ' The i-th original is paired with the i-th translation. If there are fewer
                ' translations, the null-conditional yields Nothing, which encodes to an empty
                ' span. sent starts as Nothing and &= treats it as empty.
                sent &= sent_temp.Replace("@line", WebUtility.HtmlEncode(sent_orig(i).InnerText)).Replace("@trans", WebUtility.HtmlEncode(sent_trans(i)?.InnerText))
            Next
        End If

        data.Explain = data.Explain.Replace(OnlineDataOutput.URL_WORD_PLACE, WebUtility.HtmlEncode(word))
        data.Explain = data.Explain.Replace("@phon", WebUtility.HtmlEncode(phon))
        data.Explain = data.Explain.Replace("@def", WebUtility.HtmlEncode(def))
        data.Explain = data.Explain.Replace("@sent", sent)
        Return True

    End Function
#End Region
#Region "公共函数"
    ''' <summary>
    ''' Returns Nothing when the path matches no node, so callers' Replace calls insert an empty
    ''' encoding.
    ''' </summary>
    Private Function GetXmlNodeText(ByVal xml As Xml.XmlDocument, ByVal path As String) As String
        Dim xnode As Xml.XmlNode = xml.SelectSingleNode(path)
        If xnode IsNot Nothing Then
            Return xnode.InnerText
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Removes each tag-to-endtag span, inserting replaceStr in its place. Searching restarts from
    ''' the beginning after each removal. For example, "a&lt;h2&gt;x&lt;/h2&gt;b" finds the start at
    ''' 1 and the end tag at 6, then removes 6 - 1 + 5 = 10 characters, leaving "ab".
    ''' </summary>
    Private Shared Function RemoveTag(ByVal s As String, ByVal tag As String, ByVal endtag As String, ByVal replaceStr As String) As String
        Dim startIndex As Integer = s.IndexOf(tag)
        While startIndex > -1
            Dim nextIndex As Integer = s.IndexOf(endtag, startIndex)
            ' An unclosed tag is left as it is.
            If nextIndex < 0 Then Exit While
            s = s.Remove(startIndex, nextIndex - startIndex + endtag.Length)
            ' Both Nothing and an empty string skip the insertion.
            If replaceStr <> Nothing Then
                s = s.Insert(startIndex, replaceStr)
            End If
            startIndex = s.IndexOf(tag)
        End While
        Return s
    End Function


#Region "IDisposable Support"
    ''' <summary>
    ''' Aborts a pending web request, if one was assigned.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If webReq IsNot Nothing Then
            webReq.Abort()
        End If
        GC.SuppressFinalize(Me)
    End Sub

#End Region

#End Region

End Class
