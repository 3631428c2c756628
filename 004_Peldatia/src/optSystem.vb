' Options page for system settings. On Load it copies values from the shared Configuration and the
' registry into its controls, and lists the installed languages and the valid style sheets on
' disk. UnloadMe copies the control states back, writing the language name and chosen style file
' to the registry and everything else to Configuration. Only the startup checkbox and the
' quote-file picker write anything earlier, so the owner must call UnloadMe to keep the other
' changes.
Imports System.IO

Public Class optSystem
    Private Config As Configuration
    ''' <summary>
    ''' CSS文件中，代表这是有效CSS的标识符
    ''' </summary>
    ''' <remarks></remarks>
    Private Const CssMagicWord As String = "quavefen_style_"

    Public Sub New(ByVal _config As Configuration)
        Config = _config

        ' 此调用是 Windows 窗体设计器所必需的。
        InitializeComponent()

        ' 在 InitializeComponent() 调用之后添加任何初始化。
    End Sub
    Private Sub optSystem_Load(sender As Object, e As EventArgs) Handles Me.Load
        With Config
            cbRunMin.Checked = .System_RunMin
            cbTooltip.Checked = .System_ShowToolTip
            tbTipFile.Text = .System_ProverbPos
            cbOnlineContent.Checked = .System_Startup_ShowNews
            cbCloseIsMin.Checked = .System_CloseIsMinimize
            ' Setting either radio button fires its CheckedChanged handler below, so the enabled
            ' state of the quote-file box and button follows the loaded setting.
            If .System_Startup_ShowCusQod Then
                rbQodCus.Checked = True
            Else
                rbQodOnline.Checked = True
            End If
        End With

        ' When this turns the box on, cbRunAtWindowsStart_CheckedChanged runs and rewrites the
        ' same Run entry with the same path.
        cbRunAtWindowsStart.Checked = IsRunAtStartup()

        Dim languagelist As List(Of System.Globalization.CultureInfo) = FrResource.GetInstalledLocales()
        cbLanguage.DisplayMember = "NativeName"
        For idx As Integer = 0 To languagelist.Count - 1
            If languagelist(idx) IsNot Nothing Then
                cbLanguage.Items.Add(languagelist(idx))
                ' The language whose LCID matches the stored one becomes the selection; if none
                ' matches, no language is selected.
                If languagelist(idx).LCID = Config.System_LanguageLCID Then cbLanguage.SelectedIndex = idx
            End If
        Next idx

        RefreshCssFile()
    End Sub
    ''' <summary>
    ''' 载入css文件
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub RefreshCssFile()
        Try
            ' 获取当前的CSS文件名称
            Dim CurrentStyleName As String = CStr(SystemCtrl.RegReadData_User("Software\Francophonie\Eshelper\Miscellaneous", "StyleFileName", "style.css")) ' 0.8.1可用字段
            ' 以styleXXXX.css命名的文件为自定义样式文件
            Dim CssFileList() As String = Directory.GetFiles(FrDataBase.FrDBConstants.ApplicationPath & "\dat\res\", "style*.css")

            Dim StreamReader As StreamReader
            Dim SubStr As String, FileNameWithoutPath As String
            For i As Integer = 0 To CssFileList.Length - 1
                StreamReader = New StreamReader(CssFileList(i))

                SubStr = StreamReader.ReadLine()
                ' 如果包括魔术字符串，那么就加入文件列表
                If SubStr.Contains(CssMagicWord) Then
                    ' 在ListBox和ToolTip中，都不包含完整的路径
                    FileNameWithoutPath = Path.GetFileName(CssFileList(i))
                    ' 构建列表，其中不包括CSS文件中魔术字符串代表的注释或调试字符
                    Dim lbi As CssListItem = New CssListItem(SubStr.Replace(CssMagicWord, Nothing).Replace("/*", Nothing).Replace("*/", Nothing), FileNameWithoutPath)

                    cbCssColor.Items.Add(lbi)

                    ' The comparison is exact and case-sensitive, against the bare file name
                    ' stored by UnloadMe.
                    If FileNameWithoutPath = CurrentStyleName Then
                        cbCssColor.SelectedItem = lbi
                    End If
                End If

                ' This runs on every pass, so the first style stays selected only until a later
                ' file matches the stored name. The SelectedItem above then replaces it.
                If cbCssColor.SelectedIndex = -1 AndAlso cbCssColor.Items.Count > 0 Then cbCssColor.SelectedIndex = 0

                StreamReader.Close()
            Next i
        Catch ex As Exception
            ' Any exception raised while reading ends the whole scan here, so style files after
            ' the failing one are not listed.
            MsgBox(ex.ToString(), MsgBoxStyle.Exclamation, "西班牙语助手  ")
        End Try
    End Sub
    Public Sub UnloadMe()
        With Config
            .System_ProverbPos = tbTipFile.Text
            .System_RunMin = cbRunMin.Checked
            .System_Startup_ShowNews = cbOnlineContent.Checked
            .System_CloseIsMinimize = cbCloseIsMin.Checked
            If rbQodOnline.Checked Then
                .System_Startup_ShowCusQod = False
            Else
                .System_Startup_ShowCusQod = True
            End If
            ' 保存语言设置
            Dim selected_language As System.Globalization.CultureInfo = CType(cbLanguage.SelectedItem, System.Globalization.CultureInfo)
            ' The registry is written only when the language actually changes; picking the current
            ' language again leaves it untouched.
            If selected_language IsNot Nothing AndAlso selected_language.LCID <> .System_LanguageLCID Then
                .System_LanguageLCID = selected_language.LCID
                SystemCtrl.RegWriteData_User("Software\Francophonie\Eshelper\Miscellaneous", "Language", selected_language.Name)
            End If

            If cbTooltip.Checked Then
                .System_ShowToolTip = True
            Else
                .System_ShowToolTip = False
            End If
            ' Stores the bare file name that RefreshCssFile compares against on the next load.
            ' With no selection, the stored style is kept.
            If cbCssColor.SelectedItem IsNot Nothing Then SystemCtrl.RegWriteData_User("Software\Francophonie\Eshelper\Miscellaneous", "StyleFileName", DirectCast(cbCssColor.SelectedItem, CssListItem).FileName)
        End With
    End Sub
    ''' <summary>
    ''' Pairs the display name taken from a style file's first line with the file name that is saved
    ''' when the item is chosen.
    ''' </summary>
    Private Class CssListItem
        Private _styleName As String
        Public ReadOnly Property StyleName() As String
            Get
                Return _styleName
            End Get
        End Property
        Private _fileName As String
        Public ReadOnly Property FileName() As String
            Get
                Return _fileName
            End Get
        End Property
        Public Sub New(ByVal mStyleName As String, ByVal mFileName As String)
            _styleName = mStyleName
            _fileName = mFileName
        End Sub
    End Class
    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        Dim OpenFileDialog1 As OpenFileDialog
        OpenFileDialog1 = New OpenFileDialog()
        OpenFileDialog1.RestoreDirectory = True
        OpenFileDialog1.InitialDirectory = System.Windows.Forms.Application.StartupPath & "\frqod"
        OpenFileDialog1.Filter = FrResource.GetText("Config.System.OpenFileFilter")
        If OpenFileDialog1.ShowDialog() = DialogResult.OK Then
            tbTipFile.Text = OpenFileDialog1.FileName
            ' The saved position in the quote file is reset to 0 only when the path really
            ' changes; choosing the same file again keeps the current position. This writes
            ' Configuration at once, before UnloadMe.
            If Config.System_ProverbPos <> tbTipFile.Text Then
                Config.System_ProverbPos = tbTipFile.Text
                Config.System_ProverbIdx = 0 ' 变更文件后需要将index清零
            End If
        End If
        OpenFileDialog1.Dispose()
    End Sub

    Private Sub rbQodCus_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbQodCus.CheckedChanged
        tbTipFile.Enabled = True
        Button3.Enabled = True
    End Sub

    Private Sub rbQodOnline_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbQodOnline.CheckedChanged
        tbTipFile.Enabled = False
        Button3.Enabled = False
    End Sub

    Private Sub cbRunAtWindowsStart_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbRunAtWindowsStart.CheckedChanged
        SetRunAtStartup(cbRunAtWindowsStart.Checked)
    End Sub

    Private Const StartupKeyPath As String = "Software\Microsoft\Windows\CurrentVersion\Run"
    Private Function IsRunAtStartup() As Boolean
        Try
            ' Reads the Run entry named after the executable, with an empty default. Any failure
            ' while reading counts as not registered.
            Dim startAt As String = CStr(SystemCtrl.RegReadData_User(StartupKeyPath, "Eshelper.Main.exe", ""))
            ' The match is an exact string comparison with the full path, so an entry pointing to
            ' another install location reads as off.
            If System.IO.Path.Combine(FrDataBase.FrDBConstants.ApplicationPath, "Eshelper.Main.exe") = startAt Then Return True
        Catch
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Applied as soon as the checkbox changes, not deferred to UnloadMe. On failure the message is
    ''' shown, but the checkbox keeps its new state.
    ''' </summary>
    Private Sub SetRunAtStartup(Enable As Boolean)
        Try
            If Enable Then
                SystemCtrl.RegWriteData_User(StartupKeyPath, "Eshelper.Main.exe", System.IO.Path.Combine(FrDataBase.FrDBConstants.ApplicationPath, "Eshelper.Main.exe"))
            Else
                ' Disabling removes the entry named after the executable under the Run key.
                SystemCtrl.RegDeleteKey_User(StartupKeyPath, "Eshelper.Main.exe")
            End If
        Catch
            MsgBox(FrResource.GetText("Config.System.MakeStartErr"), MsgBoxStyle.Exclamation, "西班牙语助手  ")
        End Try
    End Sub
End Class
