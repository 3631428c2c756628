''' <summary>
''' The study-list store (study.db in the user data folder), called as the main program calls it.
''' </summary>
Public Class StudyListTests
    Public Sub New()
        FrResource.Initialize()
    End Sub

    <Fact>
    Public Sub AddedWordsKeepTheirDates()
        Dim store As New CustomizeSQL
        Dim item As New CustomizeListItemSQL(New DBIndex(DBEnums.RecordItem_TYPE.DIC_Item, "datetest"))
        item.ItemAddtime = New DateTime(2024, 3, 5, 10, 20, 30)
        item.Rating = 2
        store.SqlSaveStudyListItem(item, True)
        Dim back As CustomizeListItemSQL = store.StudyList(False).First(Function(i) i.Word = "datetest")
        Assert.Equal(New DateTime(2024, 3, 5, 10, 20, 30), back.ItemAddtime)
    End Sub
End Class
