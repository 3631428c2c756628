Imports System.Globalization
Imports System.Text

Namespace FrDataBase
''' <summary>
''' Index keys of dictionary words: lower case without diacritics.
''' </summary>
Public Class IndexOprt
    ''' <summary>
    ''' Lower-cases the word and drops its diacritics, e.g. "Être" gives "etre". Other characters
    ''' such as "@ # ! '" are kept. Nothing gives Nothing.
    ''' </summary>
    Public Shared Function RemoveAccentForIdx(ByVal s As String) As String
        If s Is Nothing Then Return Nothing
        Dim sb As New StringBuilder(s.Length)
        For Each c As Char In s.ToLowerInvariant.Normalize(NormalizationForm.FormD)
            If CharUnicodeInfo.GetUnicodeCategory(c) <> UnicodeCategory.NonSpacingMark Then sb.Append(c)
        Next
        Return sb.ToString.Normalize(NormalizationForm.FormC)
    End Function

    ''' <summary>
    ''' Ordinal order of the index keys of both words; Nothing counts as "". Dictionary records are
    ''' sorted by it.
    ''' </summary>
    Public Shared Function MyCompare(ByVal a As String, ByVal b As String) As Integer
        Return String.CompareOrdinal(RemoveAccentForIdx(If(a, "")), RemoveAccentForIdx(If(b, "")))
    End Function

    ''' <summary>
    ''' Removes every startTag…endTag block found from index start on; s is unchanged when none is.
    ''' </summary>
    Public Shared Function RemoveSubStr(ByVal s As String, ByVal startTag As String, ByVal endTag As String, ByVal start As Integer) As String
        If s Is Nothing Then Return s
        Dim i As Integer = s.IndexOf(startTag, start)
        Do While i >= 0
            Dim j As Integer = s.IndexOf(endTag, i + startTag.Length)
            If j < 0 Then Exit Do
            s = s.Remove(i, j + endTag.Length - i)
            i = s.IndexOf(startTag, i)
        Loop
        Return s
    End Function
End Class
End Namespace
