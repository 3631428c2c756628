' A form that lets the user pick a picture for a word. On load it fetches a JSON list of images
' for the word without blocking. Each image is then downloaded without blocking, scaled, and added
' to the image list and the list view, with the item keyed by its image id. Choosing an item, or
' pressing OK with one selected, saves that thumbnail under the user data "thumbs" folder, named
' after the word, and records selectedImageId. Report deletes the saved thumbnail and sends a
' report, and Disable turns off the image dictionary through DicFetch.
Imports System.IO
Imports Peldatia.FrDataBase
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json

Public Class ThumbnailSelector
    Dim currentword As String
    Public selectedImageId As String
    Public DicFetch As FrDataBase.DicLibsWindows

    Public Sub New(ByVal word As String, ByVal _dicfetch As FrDataBase.DicLibsWindows)
        ' 此调用是设计器所必需的。
        InitializeComponent()

        ' 在 InitializeComponent() 调用之后添加任何初始化。
        currentword = word
        DicFetch = _dicfetch
    End Sub

    Private Sub ThumbnailSelector_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The word is URL-encoded into the request path.
        Dim imgUriStr As String = "http://api.evviria.com/api/v2/dicts/es/images/" + System.Web.HttpUtility.UrlEncode(currentword)
        Try
            Dim webc As New System.Net.WebClient()
            webc.Proxy = Nothing
            ' Only errors raised while starting the request are caught here; download errors
            ' surface in the completion handler.
            AddHandler webc.DownloadStringCompleted, AddressOf DownloadImageListComplete
            webc.DownloadStringAsync(New Uri(imgUriStr))
        Catch ex As Exception

        End Try
    End Sub

    Private Sub btnOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOk.Click
        ChangeThumbnail()
    End Sub

    Private Sub DownloadImageListComplete(ByVal sender As Object, ByVal e As System.Net.DownloadStringCompletedEventArgs)

        Dim o As JToken
        Try
            ' e.Result throws when the download failed, so the catch leaves the list empty. The
            ' reply is expected to hold an "Img" array whose items have "Url" and "Id".
            o = JToken.ReadFrom(New JsonTextReader(New IO.StringReader(e.Result)))
            Dim imgArray As JArray = CType(o("Img"), JArray)

            For Each item As JToken In imgArray.Children
                Dim uriStr As String = item.Item("Url").ToString()
                Dim Item_id As String = item.Item("Id").ToString()
                Dim webc As New System.Net.WebClient()
                webc.Proxy = Nothing
                AddHandler webc.DownloadDataCompleted, AddressOf DownloadImageDataComplete
                ' The id travels as user state so that the completion handler can key the list
                ' item by it.
                webc.DownloadDataAsync(New Uri(uriStr), Item_id)
            Next
        Catch ex As Exception

        End Try

    End Sub

    Private Sub DownloadImageDataComplete(ByVal sender As Object, ByVal e As System.Net.DownloadDataCompletedEventArgs)
        ' A picture that failed to download or is no image is left out; the others still show.
        Try
            Dim Item_Id As String = e.UserState.ToString()
            Dim streamImg As System.IO.Stream = New System.IO.MemoryStream(e.Result)
            Dim img As System.Drawing.Image = Bitmap.FromStream(streamImg)
            ' Images appear in the order their downloads finish, not in the order of the JSON
            ' list.
            thumbnailList.Images.Add(Peldatia.Quavefen.Utility.ScaleThumbnail(img))
            ' The item's image index is the image just added, so item positions and image
            ' positions stay in step.
            listView.Items.Add(Item_Id, Nothing, thumbnailList.Images.Count - 1)
        Catch ex As Exception

        End Try
    End Sub

    Private Sub listView_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles listView.SelectedIndexChanged
        ChangeThumbnail()
        ' Selecting an item saves it and closes the dialog with OK at once.
        DialogResult = DialogResult.OK
    End Sub

    Private Function GetThumbnailFileName() As String
        ' GetFullPath resolves the word against the thumbs folder. A result that lies outside the
        ' folder, or that is the folder itself (as for an empty word), gives Nothing, and nothing
        ' is saved or deleted.
        Dim thumbsDir As String = System.IO.Path.GetFullPath(System.IO.Path.Combine(FrDBConstants.myUserAppDataPath, "thumbs\"))
        Dim fnameStr As String = System.IO.Path.GetFullPath(thumbsDir + currentword)
        If fnameStr.Length <= thumbsDir.Length OrElse Not fnameStr.StartsWith(thumbsDir, StringComparison.OrdinalIgnoreCase) Then
            Return Nothing
        End If
        Return fnameStr
    End Function

    Private Sub ChangeThumbnail()
        If listView.SelectedIndices.Count > 0 Then
            Dim idx As Integer = listView.SelectedIndices(0)
            Dim fnameStr As String = GetThumbnailFileName()
            If fnameStr IsNot Nothing Then
                ' The selected item's index is also its image index, because items are only ever
                ' appended next to their images.
                thumbnailList.Images(idx).Save(fnameStr)
            End If
            selectedImageId = listView.Items(idx).Name
        End If
    End Sub

    Private Sub btnReport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnReport.Click
        If MsgBox("如果您认为该图片中有不合适的内容，请向我们提交。", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
            Dim fnameStr As String = GetThumbnailFileName()
            If fnameStr IsNot Nothing Then
                System.IO.File.Delete(fnameStr)
            End If
            Dim webc As New System.Net.WebClient()
            webc.Proxy = Nothing
            ' With no selection, the previously recorded selectedImageId is reported.
            Dim idx As Integer = 0
            If listView.SelectedIndices.Count > 0 Then
                idx = listView.SelectedIndices(0)
                selectedImageId = listView.Items(idx).Name
            End If
            Try
                ' The word is escaped here, but the id is inserted as it stands.
                Dim uriStr As String = "http://api.evviria.com/api/v2/dicts/image/reportinpropriety?id=@id&word=@word&lang=es".Replace("@word", Uri.EscapeDataString(currentword)).Replace("@id", selectedImageId)
                ' The report is sent without waiting for or checking the reply.
                webc.DownloadDataAsync(New Uri(uriStr))
            Catch ex As Exception

            End Try
            DialogResult = DialogResult.No
        End If
    End Sub

    Private Sub btnDisable_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDisable.Click
        If MessageBox.Show("是否完全关闭图片词典，不再使用？", "西班牙语助手  ", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then
            ' Closing with No tells the caller that no picture was chosen.
            DicFetch.DisableImageDict()
            MessageBox.Show("图片词典已经关闭。 如果需要，您可以在 ‘工具’ - ‘设置中心’ - ‘词典设置’中重新开启", "西班牙语助手  ", MessageBoxButtons.OK, MessageBoxIcon.Information)
            DialogResult = DialogResult.No
        End If

    End Sub


End Class
