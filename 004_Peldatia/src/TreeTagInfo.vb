<Serializable()> _
Public Class TreeTagInfo
    Private mType As Types
    Public Property TYPE() As Types
        Get
            Return mType
        End Get
        Set(ByVal value As Types)
            mType = value
        End Set
    End Property
    ''' <summary>
    ''' The members take implicit values 0 to 3 in declaration order, so an unset TYPE is Empty.
    ''' </summary>
    Public Enum Types As Integer
        ''' <summary>
        ''' 通常是一个文件夹
        ''' </summary>
        ''' <remarks></remarks>
        Empty
        StorageData
        RSSLink
        HTMLLink
    End Enum
    Public LinkString As String
    ''' <summary>
    ''' Leaves TYPE at Empty and LinkString at Nothing.
    ''' </summary>
    Public Sub New()

    End Sub

    Public Sub New(ByVal type As Types, ByVal link As String)
        mType = type
        LinkString = link
    End Sub
End Class
