''' <summary>
''' Members for items that have a unique key, an add time and a deleted flag.
''' </summary>
Public Interface IAddTimeComparable
    ReadOnly Property UniqueKey() As String
    Property AddTime() As Long
    Property IsItemDeleted() As Boolean
    Sub Delete()
End Interface
