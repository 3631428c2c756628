''' <summary>
''' Reads records from a UTF-8 text file, one per line. Each character is stored XORed with a fixed
''' two-byte key, and each decoded line splits into the fields of a RevStructure. Initialize must
''' run before any read, and DisposeRevFile closes the reader. GetRevStructure rewinds and counts
''' lines from the start of the file. GetNextRevStructure continues from wherever the shared reader
''' last stopped, so mixing the two reads relative to the last call.
''' </summary>
Public Class ClsRevData

    Private sr As System.IO.StreamReader

    '+打开背诵文件
    Sub Initialize(ByVal FileName As String)
        sr = New System.IO.StreamReader(New System.IO.FileStream(FileName, IO.FileMode.OpenOrCreate, IO.FileAccess.Read, IO.FileShare.ReadWrite), System.Text.Encoding.UTF8)
    End Sub

    '+关闭背诵文件
    Sub DisposeRevFile()
        sr.Close()
    End Sub

    '+读取Line行的解密背诵内容并赋值给Structure
    Function GetRevStructure(ByVal LineNum As Integer) As RevStructure

        ' Rewinding only the base stream would leave old text in the reader's buffer; discarding
        ' the buffer makes the next ReadLine start at the first line.
        sr.BaseStream.Seek(0, System.IO.SeekOrigin.Begin)
        sr.DiscardBufferedData()

        Dim i As Integer
        ' LineNum is zero-based: 2 skips two lines and returns the third.
        For i = 0 To LineNum - 1
            sr.ReadLine()
        Next

        Return AssignRevStructure(Encrypt(sr.ReadLine))


    End Function

    '+读取下一行的解密背诵内容并赋值给Structure
    Function GetNextRevStructure(Optional ByVal SkipNum As Integer = 1) As RevStructure

        ' The default of 1 skips nothing; 3 drops two lines and decodes the third after the
        ' current position; zero or less also skips nothing.
        For i As Integer = 1 To SkipNum - 1
            sr.ReadLine()
        Next

        Return AssignRevStructure(Encrypt(sr.ReadLine))
    End Function

    '+将读入的字符串加载为Structure
    Function AssignRevStructure(ByVal str As String) As RevStructure
        ' Splits on either ' or #. With fewer than six fields, or no line at all (Nothing past the
        ' end of the file), the function returns an empty structure with ID 0.
        Dim fields() As String = If(str, "").Split("'#".ToCharArray)

        If fields.GetUpperBound(0) < 5 Then Exit Function

        ' AddTime and ID are converted implicitly from text, so a field that is not a valid date
        ' or integer throws.
        With AssignRevStructure
            '以下是将文件中的内容赋值到Structure.
            .Word = fields(0)
            .Exp = fields(1)
            .AddTime = fields(2)
            .Know = fields(3)
            .Phonetic = fields(4)
            .ID = fields(5)
        End With
    End Function

    '+从其它模块调用，负责配置文件的加密及解密
    Function Encrypt(ByVal WordToEncrypt As String) As String

        ' XOR with the same key undoes itself, so this one function both encodes and decodes; for
        ' Nothing or an empty string the loop never runs and the result is Nothing.
        Dim str2(1) As Byte
        'str (j) 代表字符串的第j个字节(字符)
        For j As Integer = 1 To Len(WordToEncrypt)

            ' Each one-based character becomes its two little-endian UTF-16 bytes, and each byte
            ' is XORed with its own key byte.
            str2 = System.Text.Encoding.Unicode.GetBytes((Mid(WordToEncrypt, j, 1)))
            'XOR密钥
            str2(0) = str2(0) Xor &H52
            str2(1) = str2(1) Xor &H75

            Encrypt = Encrypt & System.Text.Encoding.Unicode.GetChars(str2)
        Next
    End Function

    Structure RevStructure
        Dim ID As Integer
        Dim Word As String
        Dim Exp As String
        Dim Phonetic As String
        Dim AddTime As Date
        Dim Know As String
    End Structure

End Class
