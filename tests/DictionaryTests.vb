''' <summary>
''' Dictionary reading and conjugation over the shipped sample files, as the library is called.
''' </summary>
Public Class DictionaryTests
    Private Shared ReadOnly Dic As String = FrDBConstants.ApplicationPath & "\dic\"

    Public Sub New()
        FrResource.Initialize()
    End Sub

    <Fact>
    Public Sub LookUpByWordAndByRecordId()
        Using libs As New DicLibsWindows(Nothing, True)
            Dim idx As DBIndex = Nothing
            Assert.True(libs.MainDataBase.GetDicIdx("Maison", False, idx))
            Assert.Equal("maison", idx.Word)
            Assert.Equal(1, idx.LibID)
            Assert.Equal("n.f. 房子，住宅", libs.GetExplainSimplify(idx))
            Dim again As DBIndex = libs.GetDicIdx(idx.RecordId, 1)
            Assert.Equal("maison", again.Word)
            Assert.False(libs.MainDataBase.GetDicIdx("maisonnette", False, idx))
            Assert.Null(libs.GetExplainSimplify(libs.GetDicIdx(1, 42)))
        End Using
    End Sub

    <Fact>
    Public Sub FindConjugationByAnyAccentForm()
        Dim cg As New ConjugaisonFetchPC(Dic & "cg.bin", Nothing)
        Dim idx As DBIndex = cg.FindCG("AIMÂMES")
        Assert.Equal("aimames", idx.Word)
        cg.GetCGDATA(0, idx, False)
        Assert.Equal(3, cg.currentCGData.WhichCg)
        Dim text As String = cg.CG_Generate(True, cg.currentCGData)
        Assert.StartsWith("Indicatif Passé Simple", text)
        Assert.Contains("Nous aimâmes", text)
        Assert.Null(cg.FindCG("parler"))
    End Sub
End Class
