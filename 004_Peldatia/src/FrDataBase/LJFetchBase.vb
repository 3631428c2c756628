Option Explicit On
Option Strict On
Namespace FrDataBase
    Public Class LjFetchBase

        ''' <summary>
        ''' Fixed limit of 20 sentences, held as a private constant.
        ''' </summary>
        Private Const MAX_LJSentence_Count As Integer = 20
    End Class
End Namespace
