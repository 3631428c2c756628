Imports System.Text
Imports System.Collections.Specialized
Imports System.Globalization

Public Class PySupport

	Private Shared hzTOpy As StringDictionary
    Private Shared Sub Init()

        ' The table is shared only once it is whole, so a failed load is tried again next time.
        Dim table As New StringDictionary()

        ' FileMode.Open makes a missing table file throw out of the calling formatter.
        Dim sr As System.IO.StreamReader = New System.IO.StreamReader(New System.IO.FileStream(FrDataBase.FrDBConstants.ApplicationPath & "\PySupport\PyMix.txt", System.IO.FileMode.Open, System.IO.FileAccess.Read), System.Text.Encoding.UTF8)
        Dim strData As String = sr.ReadToEnd()
        sr.Close()

        Dim i As Integer
        ' Entries are comma-separated, each a one-character key followed by its reading. An empty
        ' entry or a repeated key throws, and hzTOpy then stays Nothing.
        Dim alldata() As String = strData.Split(",")
        For i = 0 To alldata.Length - 1
            table.Add(alldata(i).Substring(0, 1), alldata(i).Substring(1))
        Next
        hzTOpy = table
    End Sub

    Public Shared Function GetPy(ByVal hz As String) As String

        If hzTOpy Is Nothing Then
            Init()
        End If

        Dim result As String

        ' In Visual Basic, Nothing compares equal to an empty string, so Nothing input also
        ' returns Nothing.
        If hz = "" Then
            Return Nothing
        End If

        Dim TmpStr As String
        Dim hzChars As Char() = hz.ToCharArray()

        For i As Integer = 0 To hzChars.Length - 1

            ' A character with no entry yields Nothing. VB's <> Nothing is also False for an empty
            ' reading, so both cases take the Else branch.
            TmpStr = hzTOpy.Item(hzChars(i))
            If TmpStr <> Nothing Then
                ' For example, a character mapped to zhong gives the character, then (zhong)
                ' inside a PY-class div, then a space.
                result &= hzChars(i) & "<div class=""PY"">(" & TmpStr & ")</div> "
            Else
                ' result starts as Nothing, which &= treats as an empty string.
                result &= hzChars(i)
            End If

        Next

        Return result

    End Function

    Public Shared Function GetPlainPy(ByVal hz As String) As String
        If hzTOpy Is Nothing Then
            Init()
        End If

        Dim result As String

        If hz = "" Then
            Return Nothing
        End If
        Dim TmpStr As String
        Dim hzChars As Char() = hz.ToCharArray()
        For i As Integer = 0 To hzChars.Length - 1
            TmpStr = hzTOpy.Item(hzChars(i))
            If TmpStr <> Nothing Then
                result &= " " & TmpStr
            Else
                result &= hzChars(i)
            End If
        Next
        ' Each reading is preceded by a space, so Trim removes only the first one. Unknown
        ' characters attach without a space: readings ni and hao with an unknown X between give
        ' niX hao.
        Return result.Trim()
    End Function

    Public Shared Function GetPyLine(ByVal hz As String) As String
        If hzTOpy Is Nothing Then
            Init()
        End If

        Dim result As String

        If hz = "" Then
            Return Nothing
        End If
        Dim TmpStr As String
        Dim hzChars As Char() = hz.ToCharArray()
        For i As Integer = 0 To hzChars.Length - 1
            TmpStr = hzTOpy.Item(hzChars(i))
            If TmpStr <> Nothing Then
                result &= TmpStr & " "
            Else
                ' An unknown character becomes an underscore padded by spaces, keeping one slot
                ' per character.
                result &= " _ "
            End If
        Next
        Return "<div class=""PY"">" & result & "</div> "
    End Function

    Public Shared Function GetPyNoSpace(ByVal hz As String) As String
        If hzTOpy Is Nothing Then
            Init()
        End If

        Dim result As String

        If hz = "" Then
            Return Nothing
        End If
        Dim TmpStr As String
        Dim hzChars As Char() = hz.ToCharArray()
        For i As Integer = 0 To hzChars.Length - 1
            TmpStr = hzTOpy.Item(hzChars(i))
            ' Characters without an entry add nothing, since Nothing concatenates as an empty
            ' string.
            result &= TmpStr
        Next
        ' For example, the readings zhōng and guó join to zhōngguó, which becomes zhongguo.
        result = RemoveAccentMarks(result).ToLower().Trim()
        Return result
    End Function

    ''' <summary>
    ''' Remove accent marks from characters in a string
    ''' </summary>
    ''' <param name="s">The original unicode string</param>
    ''' <returns>String with Remove accent marks from characters</returns>
    Public Shared Function RemoveAccentMarks(ByVal s As String) As String
        s = s.Replace("ü", "u")
        ' FormD splits each accented letter into its base letter plus combining marks, which the
        ' loop then drops; lǜ, for example, becomes lu.
        Dim S1 As String = s.Normalize(NormalizationForm.FormD)

        Dim SB As New StringBuilder()
        Dim i As Integer
        Dim TempChar As Char

        For i = 0 To S1.Length - 1
            TempChar = S1(i)
            If CharUnicodeInfo.GetUnicodeCategory(TempChar) <> UnicodeCategory.NonSpacingMark Then
                SB.Append(TempChar)
            End If
        Next i
        Return SB.ToString()
    End Function

    Public Shared Function GetHTMLPairedPY(ByVal hz As String) As String
        ' Returns the original text, a line break, then the GetPy annotation wrapped in a
        ' SepecificDic span.
        Return hz & "<BR> <span class=""SepecificDic"" > " & PySupport.GetPy(hz) & "</span>"
    End Function

End Class
