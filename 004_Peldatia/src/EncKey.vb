Namespace Global.libc
''' <summary>
''' Decrypts the encrypted header of an original dictionary. This build carries no decoder:
''' encrypted headers are refused, so only unencrypted dictionaries load.
''' </summary>
Public Class EncKey
    Public Shared Function ProcessDicHeader(ByVal header() As Byte, ByVal keyFiles() As String, ByVal segmentFile As String, ByVal flag As Boolean) As Byte()
        Throw New NotSupportedException("encrypted dictionary header")
    End Function
End Class
End Namespace
