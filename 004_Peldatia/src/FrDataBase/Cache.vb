' A fixed-size keyed cache that evicts in insertion order: a queue keeps the order keys were
' added, a dictionary serves lookups, and Add and Clear change both together so they hold the same
' keys.
Option Strict On
Namespace FrDataBase
''' <summary>
''' 底层代码，新版高速缓存，保证效率
''' </summary>
Public Class Cache(Of T, Tidx)

    Private wordList As Dictionary(Of Tidx, T)
    Private mQueue As Queue(Of Tidx)
    Private CACHE_COUNT As Integer
    Public Sub New(ByVal maxCOUNT As Integer)
        wordList = New Dictionary(Of Tidx, T)(CACHE_COUNT)
        mQueue = New Queue(Of Tidx)(CACHE_COUNT)
        ' Add compares the queue count against this limit to decide when to evict.
        CACHE_COUNT = maxCOUNT
    End Sub

    ''' <summary>
    ''' 增加高速缓存，够了则替换，不重复加入
    ''' </summary>
    Public Sub Add(ByVal _item As T, ByVal idx As Tidx)
        ' When full, the oldest key leaves both the queue and the dictionary, freeing one slot.
        If (mQueue.Count = CACHE_COUNT) Then
            Dim delidx As Tidx = mQueue.Dequeue()
            wordList.Remove(delidx)
        End If

        ' An existing key keeps its first value and queue position; it is not refreshed.
        If (wordList.ContainsKey(idx) = False) Then
            mQueue.Enqueue(idx)
            wordList.Add(idx, _item)
        End If
    End Sub

    Private hits As Integer, total As Integer = 0
    ''' <summary>
    ''' 查询缓存 ，找到则返回TRUE
    ''' </summary>
    Public Function Search(ByVal idx As Tidx, ByRef _item As T) As Boolean
        If wordList.TryGetValue(idx, _item) Then
            hits += 1
            total += 1
            ' A miss may be the 1000th lookup, so the window closes at the first hit from there.
            If total >= 1000 Then
                ' Integer / gives a Double here, e.g. 850 hits in 1000 lookups prints 0.85.
                Dim chance As Double = hits / total
                Debug.WriteLine(chance.ToString())
                hits = 0
                total = 0
            End If
            Return True
        Else
            total += 1
            Return False
        End If
    End Function

    ''' <summary>
    ''' 清除缓存
    ''' </summary>
    Public Sub Clear()
        wordList.Clear()
        mQueue.Clear()
    End Sub

End Class
End Namespace
