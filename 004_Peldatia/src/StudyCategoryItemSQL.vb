' Gives sync-tracked items a server timestamp, a local timestamp, an add time and a tombstone
' flag, and Update marks a local change by setting LocalUpdate and the local time. Shared helpers
' turn time text into a DateTime and back. StudyCategoryItemSQL builds on this for categories
' keyed by a Long id. It hides deleted categories with Tombstone instead of a negative add time
' and exposes its id as the SyncId.
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Globalization
Public MustInherit Class SyncItemBase

    ''' <summary>
    ''' Starts at the same fixed fallback file time used elsewhere, while the local and add
    ''' timestamps start at construction time.
    ''' </summary>
    Public Property ServerTimestamp As DateTime = DateTime.FromFileTimeUtc(125911296000000000)

    Public Property LocalTimestamp As DateTime = Now
    Public Property ItemAddtime As DateTime = Now
    Public Property Tombstone As Boolean
    Public Property LocalUpdate As Boolean

    Public MustOverride ReadOnly Property SyncId() As String
    Sub New()
    End Sub
    Public Sub Update()
        LocalUpdate = True
        LocalTimestamp = Now()
    End Sub
    ''' <summary>
    ''' Accepts three forms: yyyyMMdd'T'HHmmss text read as UTC, an integer below 90000000000000
    ''' read as milliseconds since the Unix epoch, or a larger integer read as a file time; for
    ''' example, 1500000000000 is taken as milliseconds.
    ''' </summary>
    Shared Function DateTimeFromPTime(ByVal ptime As String) As DateTime
        Dim culture As New System.Globalization.CultureInfo("en-US")
        Dim result As DateTime
        If DateTime.TryParseExact(ptime, "yyyyMMdd'T'HHmmss", culture, Globalization.DateTimeStyles.AdjustToUniversal Or Globalization.DateTimeStyles.AssumeUniversal, result) Then
            Return result
        Else
            Dim dw As Long
            Try
                dw = Int64.Parse(ptime)
                If dw < 90000000000000 Then
                    'millisecs
                    Dim dt As New DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)
                    result = dt.AddMilliseconds(dw)
                Else
                    result = DateTime.FromFileTimeUtc(Int64.Parse(ptime))
                End If
            Catch ex As Exception

            End Try

            Return result
        End If
    End Function
    ''' <summary>
    ''' No time zone conversion is done here, while DateTimeFromPTime reads the text back as UTC.
    ''' </summary>
    Shared Function PTimeFromDateTime(ByVal date1 As DateTime) As String
        Return date1.ToString("yyyyMMdd'T'HHmmss")
    End Function
End Class
Public Class StudyCategoryItemSQL
    Inherits SyncItemBase
    Implements IEquatable(Of Long)
    ''' <summary>
    ''' for category all
    ''' </summary>
    ''' <remarks></remarks>
    Public Const CATEGORY_ALL As Integer = -1
#Region " Properties Declaration "

    Public CategoryId As Long
    Public Name As String
    Public OrderSeed As Integer

#End Region

    ''' <summary>
    ''' Linear scan that skips tombstoned entries; the Integer id widens to compare with the Long
    ''' CategoryId.
    ''' </summary>
    Public Shared Function StudyCatContains(ByRef catList As List(Of StudyCategoryItemSQL), ByVal id As Integer) As Boolean
        For idx As Integer = 0 To catList.Count - 1
            If catList(idx).CategoryId = id AndAlso (catList(idx).Tombstone = False) Then
                Return True
            End If
        Next
        Return False
    End Function
    ''' <summary>
    ''' Returns the first match that is not tombstoned; item is left unchanged when nothing matches.
    ''' </summary>
    Public Shared Function StudyCatTryGetValue(ByRef catList As List(Of StudyCategoryItemSQL), ByVal id As Long, ByRef item As StudyCategoryItemSQL) As Boolean
        For idx As Integer = 0 To catList.Count - 1
            If catList(idx).CategoryId = id AndAlso (catList(idx).Tombstone = False) Then
                item = catList(idx)
                Return True
            End If
        Next
        Return False
    End Function
    Public Overloads Function Equals(ByVal other As Long) As Boolean Implements IEquatable(Of Long).Equals
        If other = CategoryId Then Return True
        Return False
    End Function
    Overrides Function ToString() As String
        Return Name
    End Function


#Region " New Declarations "

    Public Sub New()
    End Sub

    Public Sub New(ByVal mName As String, ByVal mID As Long)
        CategoryId = mID
        Name = mName

    End Sub

#End Region

    ''' <summary>
    ''' The category id as text serves as the sync key.
    ''' </summary>
    Public Overrides ReadOnly Property SyncId As String
        Get
            Return CategoryId.ToString
        End Get
    End Property
End Class
