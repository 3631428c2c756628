''' <summary>
''' Checks a serial code against the machine code. No key generator exists for this build: every
''' code is refused, so the licence check stays in force.
''' </summary>
Public Class KeyGen
    Public Function VerifyRegCode(ByVal machineCode As String, ByVal serialCode As String) As Boolean
        Return False
    End Function
End Class

''' <summary>
''' A string hash that stays the same across runtimes and runs (the machine code is built on it).
''' </summary>
Public Class HKey
    Public Overloads Shared Function GetHashCode(ByVal s As String) As Integer
        Dim h As Long = 5381
        For Each c As Char In s
            h = (((h << 5) + h) Xor AscW(c)) And &H7FFFFFFFL
        Next
        Return CInt(h)
    End Function
End Class

''' <summary>
''' RFC 4648 base32 decoder (case-insensitive, no padding; leftover bits are dropped).
''' </summary>
Public Class Base32
    Private Const Alphabet As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZ234567"

    Public Shared Function Decode(ByVal s As String) As Byte()
        Dim result As New List(Of Byte)
        Dim buffer As Integer = 0, bits As Integer = 0
        For Each c As Char In s.ToUpperInvariant.TrimEnd("="c)
            Dim v As Integer = Alphabet.IndexOf(c)
            If v < 0 Then Throw New FormatException("not a base32 character: " & c)
            buffer = ((buffer << 5) Or v) And &HFFF
            bits += 5
            If bits >= 8 Then
                bits -= 8
                result.Add(CByte((buffer >> bits) And &HFF))
            End If
        Next
        Return result.ToArray
    End Function
End Class
