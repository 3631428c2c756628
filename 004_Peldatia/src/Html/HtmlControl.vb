Namespace Html
''' <summary>
''' The main window's HTML view. Each member runs the page's script of the same name; ExecScript
''' runs the given script.
''' </summary>
Public Class HtmlControl
    Inherits WebBrowser

    Protected Overridable Function InvokeScript(ByVal name As String, ByVal ParamArray args() As Object) As Object
        If Document Is Nothing Then Return Nothing
        Return Document.InvokeScript(name, args)
    End Function

    Public Sub ExecScript(ByVal script As String)
        InvokeScript("eval", script)
    End Sub

    Public Sub SetStudyRating(ByVal rating As Integer)
        InvokeScript("SetStudyRating", rating)
    End Sub

    Public Sub SetNote(ByVal note As String)
        InvokeScript("SetNote", note)
    End Sub

    Public Function ConvertLegacyHighlight(ByVal legacy As String) As String
        Return CStr(InvokeScript("ConvertLegacyHighlight", legacy))
    End Function

    Public Sub RestoreHighLight(ByVal highlightLine As String)
        InvokeScript("RestoreHighLight", highlightLine)
    End Sub
End Class
End Namespace
