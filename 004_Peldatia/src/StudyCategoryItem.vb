' Describes one study category with an id, name, color and rating. A category is soft-deleted by
' storing its add time as a negative file time, the same scheme CustomizeListItem uses. The shared
' lookup helpers scan a plain list in order and skip deleted categories, so a deleted entry with a
' matching id is never returned. UniqueKey and Equals both work on the id alone.
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Globalization
Public Class StudyCategoryItem
    Implements IAddTimeComparable, IEquatable(Of Integer)
    ''' <summary>
    ''' for category all
    ''' </summary>
    ''' <remarks></remarks>
    Public Const CATEGORY_ALL As Integer = -1
#Region " Properties Declaration "

    Public Id As Integer
    Public Name As String
    Public CatColor As Color
    Public CatRating As Integer
#End Region


    ''' <summary>
    ''' Linear scan; a category counts only while its add time is not negative.
    ''' </summary>
    Public Shared Function StudyCatContains(ByRef catList As List(Of StudyCategoryItem), ByVal id As Integer) As Boolean
        For idx As Integer = 0 To catList.Count - 1
            If catList(idx).Id = id AndAlso (catList(idx).IsItemDeleted = False) Then
                Return True
            End If
        Next
        Return False
    End Function
    ''' <summary>
    ''' Returns the first non-deleted match; item is left unchanged when nothing matches.
    ''' </summary>
    Public Shared Function StudyCatTryGetValue(ByRef catList As List(Of StudyCategoryItem), ByVal id As Integer, ByRef item As StudyCategoryItem) As Boolean
        For idx As Integer = 0 To catList.Count - 1
            If catList(idx).Id = id AndAlso (catList(idx).IsItemDeleted = False) Then
                item = catList(idx)
                Return True
            End If
        Next
        Return False
    End Function
    Overrides Function ToString() As String
        Return Name
    End Function


#Region " New Declarations "

    Public Sub New()
    End Sub

    ''' <summary>
    ''' The add time starts at the current time, a positive value, so the new category is not
    ''' deleted; the parameterless constructor leaves it at zero instead.
    ''' </summary>
    Public Sub New(ByVal mName As String, ByVal mID As Integer)
        Id = mID
        Name = mName
        CatColor = Color.Transparent
        _addTime = Now().ToFileTimeUtc
    End Sub

#End Region

    ''' <summary>
    ''' Stores the negated current time, so IsItemDeleted becomes true and AddDate returns the fixed
    ''' fallback value.
    ''' </summary>
    Sub Delete() Implements IAddTimeComparable.Delete
        _addTime = -Now().ToFileTimeUtc
    End Sub
    Private _addTime As Long
    Property IsItemDeleted() As Boolean Implements IAddTimeComparable.IsItemDeleted
        Get
            Return _addTime < 0
        End Get
        Set(ByVal value As Boolean)
            ' Flipping the sign keeps the time for undelete; a zero add time cannot be marked
            ' deleted.
            If value Then
                If _addTime > 0 Then _addTime = -_addTime
            Else
                If _addTime < 0 Then _addTime = -_addTime
            End If
        End Set
    End Property
    Property AddTime() As Long Implements IAddTimeComparable.AddTime
        Get
            Return _addTime
        End Get
        Set(ByVal value As Long)
            _addTime = value
        End Set
    End Property
    Property AddDate() As DateTime
        Get
            If _addTime < 0 Then
                Return DateTime.FromFileTimeUtc(125911296000000000)
            Else
                Return DateTime.FromFileTimeUtc(_addTime)
            End If
        End Get
        Set(ByVal value As DateTime)
            _addTime = value.ToFileTimeUtc
        End Set
    End Property
    ''' <summary>
    ''' Same text format as CustomizeListItem.AddTimeP: it is parsed as UTC with en-US culture, and
    ''' the current time is used when parsing fails.
    ''' </summary>
    Property AddTimeP() As String
        Get
            Return AddDate.ToString("yyyyMMdd'T'HHmmss")
        End Get
        Set(ByVal value As String)
            Dim culture As New System.Globalization.CultureInfo("en-US")
            Dim result As DateTime
            If DateTime.TryParseExact(value, "yyyyMMdd'T'HHmmss", culture, Globalization.DateTimeStyles.AssumeUniversal, result) Then
                AddDate = result
            Else
                AddDate = Now()
            End If
        End Set
    End Property

    ReadOnly Property UniqueKey() As String Implements IAddTimeComparable.UniqueKey
        Get
            Return Id.ToString
        End Get
    End Property

    ''' <summary>
    ''' Compares an integer against Id, so lists of categories can be matched against plain ids.
    ''' </summary>
    Public Overloads Function Equals(ByVal other As Integer) As Boolean Implements IEquatable(Of Integer).Equals
        If other = Id Then Return True
        Return False
    End Function
End Class
