Imports RecitingStrip = Peldatia.Reciter.Reciter

''' <summary>
''' The word review strip, built and used as the program and its user do.
''' </summary>
Public Class ReciterTests
    <Fact>
    Public Sub StartShowsTheStrip()
        Using f As New RecitingStrip
            f.Show()
            Assert.Equal(FrResource.GetText("Reciter.Title"), f.Text)
        End Using
    End Sub
End Class
