' Builds the conjugation pages shown in the web view and loads the conjugation data for an index
' entry. The page templates come from string resources, with the stylesheet and a script file
' inlined. The full template is cached after it is first built, while the start and not-found
' pages are rebuilt on every access. GetCGDATA reads the raw line for an entry and splits it into
' alternatives. It lets the user or the caller pick one alternative and formats it through
' FormatCGDATA into the shared currentCGData, which the constructor creates.
Namespace FrDataBase
Public Class ConjugaisonFetchPC
    Inherits ConjugaisonFetchBase

    Sub New(ByVal DictionaryName As String, ByVal motherPath As String)
        MyBase.New(DictionaryName, motherPath)
        ' GetCGDATA writes its final result into this object, so it must exist before the first
        ' lookup.
        currentCGData = New CGData()
    End Sub

#Region "HTML Temple for Webview control"
    Public Overrides ReadOnly Property CgHTMLTemple() As String
        Get
            ' In VB, comparing a string with Nothing is also true for an empty string, so an empty
            ' resource makes the template rebuild on every access.
            If m_CgHTMLTemple = Nothing Then
                m_CgHTMLTemple = Peldatia.FrResource.GetText("HtmlTemple.CG")

                ' If either file is missing, ReadAllText throws and the cached template stays
                ' unset, so the next access tries again.
                Dim strStyle As String = System.IO.File.ReadAllText(FrResource.GetMainStyleFile)
                Dim extraJs As String = System.IO.File.ReadAllText(FrDBConstants.ApplicationPath + "\dat\res\main.js")
                m_CgHTMLTemple = m_CgHTMLTemple.Replace("<!--cssstyle-->", strStyle).Replace("//_extra_javascript", extraJs)
            End If
            Return m_CgHTMLTemple
        End Get
    End Property

    Public ReadOnly Property CgStartTemple() As String
        Get
            '<!--nofound-->

            Dim strStyle As String = System.IO.File.ReadAllText(FrResource.GetMainStyleFile)

            ' The start page keeps its not-found marker, which CgNoFoundTemple fills in.
            Return Peldatia.FrResource.GetText("HtmlTemple.CGStart").Replace("<!--cssstyle-->", strStyle)
        End Get
    End Property
    Default Public Overrides ReadOnly Property CgNoFoundTemple(ByVal NoFoundWord As String) As String
        Get
            Dim NotFoundStr As String = Peldatia.FrResource.GetText("HtmlTemple.CGNoFound")

            ' The word is inserted as given, and every occurrence of the placeholder is replaced.
            NotFoundStr = NotFoundStr.Replace("@NoFoundWord", NoFoundWord)
            Return CgStartTemple.Replace("<!--nofound-->", NotFoundStr)
        End Get
    End Property
#End Region


    ''' <summary>
    ''' An entry may hold several conjugations joined by "!". With -1 the user picks one in a
    ''' dialog; otherwise the index is capped at the last alternative. e.g. "a!b!c", passed 1
    ''' selects "b" and passed 5 selects "c".
    ''' </summary>
    Function GetCGDATA(ByVal MultiCGIdx As Integer, ByVal cgIdx As DBIndex, ByVal NeedHighLight As Boolean) As List(Of Integer)
        Dim Str() As String
        Dim strword As String
        'MultiCGIdx is input as -1 for CG_MENU and CG_Phonetique;
        'Mathematically, MultiCGIdx=Min(Str.Length - 1,MultiCGIdx), and therefore upper limit of MultiCGIdx should be defined.

        strword = GetCGOrgLine(cgIdx)
        ' Callers get Nothing for a missing or empty entry and must handle it.
        If String.IsNullOrEmpty(strword) Then Return Nothing

        Str = strword.Split("!"c)
        If Str IsNot Nothing AndAlso Str.Length > 1 Then

            Dim ls As New List(Of String)
            Dim i As Integer
            ' Each alternative is formatted into a throwaway CGData with highlighting off, so
            ' currentCGData is not touched while the choice list is built. Each alternative adds
            ' two entries, its category name and its original form.
            For i = 0 To Str.Length - 1
                Dim tmpIdx As New DBIndex(DBEnums.RecordItem_TYPE.CONJUGAISON_Item, cgIdx.Word)
                Dim tmpcgData As New CGData
                Dim lsIdx As List(Of Integer) = FormatCGDATA(Str(i), tmpIdx, False, tmpcgData)
                If lsIdx IsNot Nothing AndAlso lsIdx.Count > 0 Then
                    ' Only the first index returned by FormatCGDATA selects the category name. An
                    ' alternative that yields no index adds nothing to the list.
                    Dim tem As String = CGCategoryList(lsIdx(0)).ToString

                    Dim strdes As String = tmpcgData.CurrentCGOriginalForm
                    ls.Add(tem)
                    ls.Add(strdes)
                End If
            Next

            If MultiCGIdx = -1 Then
                Dim tmp As New frmMutiCG(ls)
                tmp.ShowDialog()
                ' The dialog's selectedIdx is used directly as the index into Str.
                m_MultiCGIdx = tmp.selectedIdx
                tmp.Dispose()
            Else
                m_MultiCGIdx = Math.Min(Str.Length - 1, MultiCGIdx)
            End If

            strword = Str(m_MultiCGIdx)
        Else
            m_MultiCGIdx = 0
        End If


        ' The final formatting uses the real index and the caller's highlight flag, and it fills
        ' the shared currentCGData.
        Return FormatCGDATA(strword, cgIdx, NeedHighLight, currentCGData)

    End Function
End Class
End Namespace
