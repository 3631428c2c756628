' Holds a name and an integer tag. The constructor sets both once, and they are exposed only
' through read-only properties, so an instance never changes after it is created.
Imports System.Web


Public Class CGList
    Private myCGName As String
    Private myCGTag As Integer
    Sub New(ByVal cgName As String, ByVal cgTag As Integer)
        myCGName = cgName
        myCGTag = cgTag
    End Sub

    ReadOnly Property CGName() As String
        Get
            Return myCGName
        End Get
    End Property
    ReadOnly Property CGTag() As Integer
        Get
            Return myCGTag
        End Get
    End Property
End Class
