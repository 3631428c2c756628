''' <summary>
''' One voice of the voice list: the shown name, the voice token id and its place in the list.
''' </summary>
Public Class TTSListItem
    Public ModeName As String
    Public ModeId As String
    Public Index As Integer

    Public Sub New(ByVal name As String, ByVal id As String, ByVal idx As Integer)
        ModeName = name
        ModeId = id
        Index = idx
    End Sub
End Class
