Option Explicit On
Option Strict On

''' <summary>
''' Declares no members, so creating an instance adds no behavior.
''' </summary>
Public Class NormalizeDe
    ' 标准化单词

End Class
