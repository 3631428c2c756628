' Gives central access to localized strings and objects, embedded images and icons, the stylesheet
' path, and rotating tip and proverb lines. Initialize builds a file-based ResourceManager once,
' from the .resources file that GetLocalResName picks using the user's language registry value.
' GetText and GetObject read from that manager, so Initialize must run before them. SetLocalRes
' stores a new language, clears the manager and rebuilds it. Tips and proverbs advance an index
' held in the configuration by reference, so successive calls move through the lines and wrap
' around.
Imports System.IO
Imports System.Resources
Imports System.Globalization
Imports System.Threading
Imports System.Reflection
Imports System.Drawing

Public Class FrResource
    Private Shared ourAssembly As Assembly
    Private Shared ourResManager As ResourceManager
    Const defaultRes As String = "dat\res\Strings.zh-CHS"
    Const prefixRes As String = "dat\res\Strings."
    Const ourNamespace As String = "Peldatia."
    Public Shared EnableBig5 As Boolean
    Public Shared Sub Initialize()
        ' The guard makes repeated calls do nothing; SetLocalRes clears the field to force a
        ' reload.
        If ourResManager Is Nothing Then
            Dim resName As String = FrResource.GetLocalResName()
            ourResManager = ResourceManager.CreateFileBasedResourceManager(resName, FrDataBase.FrDBConstants.ApplicationPath, Nothing)
            ourAssembly = Assembly.GetExecutingAssembly()
            ' The thread culture is set to a fixed LCID, whatever language was chosen.
            Thread.CurrentThread.CurrentCulture = New CultureInfo(2052)
        End If
    End Sub

    Public Shared Function GetLocalResName() As String
        ' The base name keeps its subfolder, e.g. a registry value of "zh-CHT" gives
        ' "dat\res\Strings.zh-CHT", which is resolved against the application path.
        Dim result As String = FrResource.prefixRes + CStr(SystemCtrl.RegReadData_User("Software\Francophonie\Eshelper\Miscellaneous", "Language", "zh-CHS"))
        Dim fname As String = result + ".resources"
        Dim fullname As String = System.IO.Path.Combine(FrDataBase.FrDBConstants.ApplicationPath, fname)

        If Not IO.File.Exists(fullname) Then
            ' A missing language file falls back to the default one, and it returns before the
            ' Big5 check, so the flag is left as it was.
            If IO.File.Exists(System.IO.Path.Combine(FrDataBase.FrDBConstants.ApplicationPath, FrResource.defaultRes + ".resources")) Then
                Return FrResource.defaultRes
            Else
                Throw New Resources.MissingManifestResourceException("找不到资源文件，请重新运行安装程序。")
            End If

        End If
        ' Big5 conversion is enabled only for a traditional Chinese file on a non-Win9x platform.
        If result.Contains("zh-CHT") AndAlso Environment.OSVersion.Platform <> PlatformID.Win32Windows Then
            FrResource.EnableBig5 = True
        End If

        Return result
    End Function

    Public Shared Sub SetLocalRes(ByVal resName As String)
        SystemCtrl.RegWriteData_User("Software\Francophonie\Eshelper\Miscellaneous", "Language", resName)
        FrResource.ourResManager = Nothing
        FrResource.ourAssembly = Nothing
        ' Only a traditional Chinese file turns Big5 conversion back on.
        FrResource.EnableBig5 = False
        FrResource.Initialize()
    End Sub

    Public Shared Function GetText(ByVal ResourceName As String) As String
        Dim result As String
        Try
            ' Before Initialize, the manager is Nothing, so the call throws and each lookup shows
            ' the exception and returns an empty string.
            result = FrResource.ourResManager.GetString(ResourceName)
        Catch exception As Exception
            MsgBox(exception.ToString())
            result = ""
        End Try
        Return result
    End Function

    Public Shared Function GetObject(ByVal ResourceName As String) As Object
        Dim result As Object
        Try
            result = FrResource.ourResManager.GetObject(ResourceName)
        Catch exception As Exception
            ' A failed lookup returns Nothing silently, unlike GetText, which shows a message box.
            result = Nothing
        End Try
        Return result
    End Function

    Public Shared Function GetImage(ByVal resName As String) As Image
        ' Embedded names carry the namespace prefix, e.g. "logo.png" is looked up as
        ' "Peldatia.logo.png".
        Dim stream As Stream = FrResource.ourAssembly.GetManifestResourceStream(FrResource.ourNamespace + resName)
        Return New Bitmap(stream)
    End Function

    Public Shared Function GetIcon(ByVal resName As String) As Icon
        ' Icons use the same namespace prefix as GetImage.
        resName = FrResource.ourNamespace + resName
        Dim stream As Stream = FrResource.ourAssembly.GetManifestResourceStream(resName)
        Return New Icon(stream)
    End Function

    '// returns a list of CultureInfo instances for which we have translations.
    Public Shared Function GetInstalledLocales() As List(Of CultureInfo)
        Dim pattern As String = "Strings*.resources"
        Dim files As String() = Directory.GetFiles(FrDBConstants.ApplicationPath + "\dat\res\", pattern)
        Dim result As New List(Of CultureInfo)()
        For i As Integer = 0 To files.Length - 1

            Dim file As String = Path.GetFileName(files(i))
            Try

                ' "Strings." has eight characters. For "Strings.zh-CHT.resources", idxStart is 8
                ' and ".resources" starts at 14, which gives "zh-CHT". A name like
                ' "Strings.resources" gives a negative length, so Substring throws and the file is
                ' reported as invalid.
                Dim idxStart As Integer = file.IndexOf("Strings.") + 8


                Dim cult As String = file.Substring(idxStart, file.IndexOf(".resources") - idxStart)

                ' An unknown culture name throws here and lands in the same message.
                result.Add(New CultureInfo(cult))
            Catch
                MsgBox(file & "不是有效的资源文件", MsgBoxStyle.Critical, "西班牙语助手  ")
            End Try

        Next

        Return result
    End Function
    Public Shared Function GetMainStyleFile() As String
        ' The registry can name another stylesheet; if that file is missing, the default style.css
        ' is used.
        Dim StyleFileName As String = Path.Combine(FrDBConstants.ApplicationPath + "\dat\res\", CStr(SystemCtrl.RegReadData_User("Software\Francophonie\Eshelper\Miscellaneous", "StyleFileName", "style.css")))

        If Not File.Exists(StyleFileName) Then
            StyleFileName = Path.Combine(FrDBConstants.ApplicationPath, "dat\res\style.css")
        End If

        Return StyleFileName
    End Function
    Public Shared Sub GetTip(ByRef config As Configuration, ByRef TipStr As String)
        Try
            ' The tip index in config advances by reference. Any failure is swallowed and leaves
            ' TipStr unchanged.
            TipStr = GetFrQodLine(FrDBConstants.ApplicationPath + "\frqod\tips.frqod", config.system_Main_TipsIdx)
            If EnableBig5 Then SystemCtrl.GetBig5(TipStr)
        Catch
        End Try


    End Sub
    Public Shared Sub GetLocalProverb(ByRef config As Configuration, ByRef provStr As String)
        Try
            ' An empty path is replaced with the bundled proverb file and written back into
            ' config.
            If config.System_ProverbPos = "" Then
                config.System_ProverbPos = Application.StartupPath & "\frqod\proverb_fc.frqod"
            End If
            If config.System_ProverbPos.EndsWith(".frqod") Then
                provStr = GetFrQodLine(config.System_ProverbPos, config.System_ProverbIdx)

            Else
                ' For a plain text file, the code skips ProverbIdx lines and returns the next one,
                ' e.g. an index of 2 returns the third line and stores 3. If the file ends during
                ' skipping, it rewinds, resets the index to 0 and returns the first line.
                Using sr As New System.IO.StreamReader(New System.IO.FileStream(config.System_ProverbPos, System.IO.FileMode.Open, System.IO.FileAccess.Read))
                    Dim ik As Integer
                    For ik = 0 To config.System_ProverbIdx - 1
                        sr.ReadLine()
                        If sr.Peek < 0 Then
                            sr.BaseStream.Seek(0, System.IO.SeekOrigin.Begin)
                            config.System_ProverbIdx = 0
                            Exit For
                        End If
                    Next ik
                    provStr = sr.ReadLine
                End Using
                config.System_ProverbIdx += 1
                ' "@" in a line marks a line break in the HTML output.
                provStr = provStr.Replace("@", "<BR>")
            End If

        Catch ex As Exception
            provStr = "读取每日一句文件错误，请在""设置中心""里重新指定一个文件。"
        End Try
    End Sub

    Private Shared Function GetFrQodLine(ByVal filename As String, ByRef idx As Integer) As String
        Dim EndIdx As Integer
        Dim br As New System.IO.BinaryReader(New System.IO.FileStream(filename, System.IO.FileMode.Open, System.IO.FileAccess.Read))
        Dim lenPerLine As Integer
        Dim totalNum As Integer
        ' A .frqod file starts with two Int32 values, the record length and the record count,
        ' followed by fixed-length records.
        lenPerLine = br.ReadInt32
        totalNum = br.ReadInt32
        ' For example, with 200-byte records, index 3 is read at byte 8 + 600 = 608.
        br.BaseStream.Seek(8 + lenPerLine * idx, IO.SeekOrigin.Begin)
        Dim idx1 As Integer
        Dim strByte(lenPerLine - 1) As Byte
        br.Read(strByte, 0, lenPerLine)
        ' The index wraps to 0 after the last record, e.g. with 10 records, index 9 is read and
        ' then set to 0.
        If idx >= totalNum - 1 Then
            idx = 0
        Else
            idx += 1
        End If

        br.Close()

        ' Records are padded with zero bytes; the scan finds the last nonzero byte so that only
        ' the text is decoded.
        For idx1 = strByte.Length - 1 To 0 Step -1
            If strByte(idx1) <> 0 Then
                EndIdx = idx1
                Exit For
            End If
        Next

        Return System.Text.Encoding.UTF8.GetString(strByte, 0, EndIdx + 1)
    End Function

End Class
