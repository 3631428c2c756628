Option Explicit On
Option Strict On
Imports libc
Imports libc.SystemCtrl

Public Class NormalizeDe
    ' 标准化单词

End Class
