''' <summary>
''' Builds an HTML export page from two text resources. AddWord fills the row template for each
''' word, numbering rows from 1 and appending them to a buffer. WriteFile puts the export time, row
''' count and collected rows into the page template, writes the result as UTF-8 and offers to open
''' it. All AddWord calls must come before WriteFile. WriteFile replaces the placeholders in
''' HtmlBODY itself, so a second call on the same instance finds them already filled.
''' </summary>
Public Class StudyListSaveHTMLClass

    Private HtmlBODY As String
    Private TableTemplate As String

    Private TableBody As New System.Text.StringBuilder
    Private count As Integer

#Region " IMPLEMENT "

    Sub New()
        HtmlBODY = FrResource.GetText("HtmlTemple.ExportPage")
        TableTemplate = FrResource.GetText("HtmlTemple.ExportTable")
    End Sub

    Public Sub AddWord(ByVal word As String, ByVal exp As String, ByVal Adddate As String, ByVal rating As Integer)
        count = count + 1
        Dim RowHTML As String
        RowHTML = TableTemplate.Replace("@id", count.ToString())
        RowHTML = RowHTML.Replace("@word", word)
        RowHTML = RowHTML.Replace("@time", Adddate)
        RowHTML = RowHTML.Replace("@rating", rating.ToString())
        ' The explanation placeholder is a literal word in the template rather than an @ token;
        ' CRLF line breaks in the explanation become BR tags.
        RowHTML = RowHTML.Replace("解释", exp.Replace(vbCrLf, "<BR>"))
        TableBody.Append(RowHTML)
    End Sub

    Public Function WriteFile(ByVal name As String) As Boolean
        Dim Wr As IO.StreamWriter
        Wr = New IO.StreamWriter(New IO.FileStream(name, IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.Read), System.Text.Encoding.UTF8)
        Try
            HtmlBODY = HtmlBODY.Replace("@exporttime", Now.ToString())
            HtmlBODY = HtmlBODY.Replace("@recnum", count.ToString())
            HtmlBODY = HtmlBODY.Replace("<tabletemple>", TableBody.ToString())
            Wr.WriteLine(HtmlBODY)
            ' Set only after the write, so the function returns False when an exception is caught.
            WriteFile = True
        Catch ex As Exception
            Dim frmError As frmErrorReporter = New frmErrorReporter(ex.ToString())
            frmError.ShowDialog()
        Finally
            ' The file is closed before the prompt, so the shell can open it. Only a page that was
            ' written is offered.
            Wr.Close()
            ' Restores the working directory to the startup folder before the optional shell open.
            System.IO.Directory.SetCurrentDirectory(Application.StartupPath)
            If WriteFile AndAlso (MsgBox("导出成功,是否要打开导出的文件？", MsgBoxStyle.Information Or MsgBoxStyle.YesNo, "西班牙语助手  ") = MsgBoxResult.Yes) Then SystemCtrl.ShellStart(name)
        End Try
    End Function

#End Region

End Class
