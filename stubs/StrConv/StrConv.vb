' Stand-in for the Chinese conversions of Visual Basic's StrConv, which Mono's Visual Basic runtime
' refuses (PlatformNotSupportedException). Compiled into Peldatia.dll, it binds before
' Microsoft.VisualBasic's StrConv for the code of namespace Peldatia: TraditionalChinese and
' SimplifiedChinese are handed on to Debian's OpenCC (opencc -c s2t.json / t2s.json over standard
' input), every other conversion to Microsoft.VisualBasic's own StrConv.
Module StrConvStandIn
    Public Function StrConv(ByVal str As String, ByVal Conversion As VbStrConv, Optional ByVal LocaleID As Integer = 0) As String
        Dim config As String
        Select Case Conversion
            Case VbStrConv.TraditionalChinese
                config = "s2t.json"
            Case VbStrConv.SimplifiedChinese
                config = "t2s.json"
            Case Else
                Return Strings.StrConv(str, Conversion, LocaleID)
        End Select
        Dim info As New ProcessStartInfo("opencc", "-c " & config) With {.UseShellExecute = False, .RedirectStandardInput = True,
            .RedirectStandardOutput = True, .StandardOutputEncoding = New Text.UTF8Encoding(False)}
        Using p As Process = Process.Start(info)
            Using input As New IO.StreamWriter(p.StandardInput.BaseStream, New Text.UTF8Encoding(False))
                input.Write(str)
            End Using
            Dim result As String = p.StandardOutput.ReadToEnd
            p.WaitForExit()
            Return result
        End Using
    End Function
End Module
