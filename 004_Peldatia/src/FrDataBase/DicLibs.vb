Namespace FrDataBase
''' <summary>
''' The set of dictionaries: every dic\*.dic beside the program, opened as a DataOutput.
''' </summary>
Public Class DicLibsBase
    Implements IDisposable

    Protected Libs As New List(Of DataOutput)

    Public Sub New(ByVal exePath As String, ByVal flag As Boolean)
        Dim dicPath As String = IO.Path.Combine(FrDBConstants.ApplicationPath, "dic")
        If Not IO.Directory.Exists(dicPath) Then Exit Sub
        For Each f As String In IO.Directory.GetFiles(dicPath, "*.dic")
            Try
                Libs.Add(New DataOutput(f, exePath))
            Catch ex As Exception
                Debug.WriteLine(f & ": " & ex.Message)
            End Try
        Next
        Libs.Sort(Function(a, b) a.DicHeader.DICT_ID.CompareTo(b.DicHeader.DICT_ID))
    End Sub

    ''' <summary>
    ''' The dictionary with the lowest DICT_ID; Nothing when none is installed.
    ''' </summary>
    Public ReadOnly Property MainDataBase() As DataOutput
        Get
            If Libs.Count = 0 Then Return Nothing
            Return Libs(0)
        End Get
    End Property

    Private Function FindLib(ByVal libId As Integer) As DataOutput
        Return Libs.Find(Function(d) d.DicHeader.DICT_ID = libId)
    End Function

    ''' <summary>
    ''' Index of record recordId in library libId; an empty index when either is absent.
    ''' </summary>
    Public Function GetDicIdx(ByVal recordId As Integer, ByVal libId As Integer) As DBIndex
        Dim d As DataOutput = FindLib(libId)
        If d Is Nothing Then
            Dim idx As New DBIndex
            idx.RecordId = recordId
            idx.LibID = libId
            Return idx
        End If
        Return d.ReadIndex(recordId)
    End Function

    ''' <summary>
    ''' The short explanation of the entry; Nothing when its library is absent or unreadable.
    ''' </summary>
    Public Function GetExplainSimplify(ByVal idx As DBIndex) As String
        Try
            Dim d As DataOutput = FindLib(idx.LibID)
            If d Is Nothing Then Return Nothing
            Return d.ReadData(idx).ExpSimplify(True)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each d As DataOutput In Libs
            d.Dispose()
        Next
        Libs.Clear()
    End Sub
End Class

Public Class DicLibsWindows
    Inherits DicLibsBase

    Public Sub New(ByVal exePath As String, ByVal flag As Boolean)
        MyBase.New(exePath, flag)
    End Sub

    ''' <summary>
    ''' Turns the picture dictionary off; the choice is kept in the registry.
    ''' </summary>
    Public Sub DisableImageDict()
        SystemCtrl.RegWriteData_User("Software\Francophonie\Eshelper\Miscellaneous", "DisableImageDict", True)
    End Sub
End Class
End Namespace
