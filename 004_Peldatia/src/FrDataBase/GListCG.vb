' Pairs a category name with its number; ToString returns the name, so converting an instance to a
' string yields the name.
Namespace FrDataBase
''' <summary>
''' 词典分类
''' </summary>
Public Class GListCG
    Private myCGName As String

    Private myCGTag As Integer
  
    ''' <summary>
    ''' 返回分类名
    ''' </summary>
    Public Overrides Function ToString() As String
        Return myCGName
    End Function

    ''' <summary>
    ''' 获取分类编号
    ''' </summary>
    Public Function GetWhichCg() As Integer
        ' The number is set only in the constructor; no member changes it.
        Return myCGTag
    End Function

    Public Sub New(ByVal CGName As String, ByVal CGTag As Integer)
        myCGName = CGName
        myCGTag = CGTag
    End Sub
End Class
End Namespace
