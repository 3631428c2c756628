' Declares shared enumerations for dictionary kinds, sites, products, online libraries, record
' item kinds, retrieval methods, storage variants and character classes. It also provides a helper
' that maps a product to its site, and a small class pairing a displayed word with its record ID.
' DicListClass returns the word from ToString, so showing an instance as text shows that word.
Namespace FrDataBase
    Public Class DBEnums
        Public Enum DICTYPES
            NormalDic = 0
            CG = 1
            TREE = 2
            UPDATE = 3
            Intell = 4
            OnlineDic = 10
            SpeechSpx = 12
            PREMIUM_DIC = 10000
        End Enum
        ''' <summary>
        ''' No explicit values are given, so FrDic is 0, GoDic_DE 1, GoDic_ES 2 and Eudic 3.
        ''' </summary>
        Public Enum TalnoViaSites
            FrDic
            GoDic_DE
            GoDic_ES
            Eudic
        End Enum
        Public Enum TalnoViaProducts
            Peldatia = 1
            Dehelper = 9
            Eshelper = 31
            ChinoisFacile = 11
            Eudic = 23
            AllProducts = 0
        End Enum
        Public Enum OnlineLibList
            Tresor_Fr = 20001
            Wiki_Fr = 20010
            Wiki_Cn = 20014
            Wiki_En = 20015
            Wiki_Cnt = 20016
            Wiki_De = 20018
            HuDong = 20011
            Baidu = 20012
            DictCn = 20013
        End Enum
        Public Enum RecordItem_TYPE
            Undefined = -1
            CONJUGAISON_Item = 0
            CUSTOMDIC_Item = -999
            DIC_Item = -9999
            Phrase_Item = -9998
        End Enum
        Public Enum OnlineDicGetMethods
            ''' <summary>
            ''' None takes the implicit value 0, which comes before Online = 1 and DB = 2.
            ''' </summary>
            None
            Online = 1
            DB = 2
        End Enum
        Public Enum DIC_CARAS
            ENC_GZ_ORG = 0
            ENC_NOCompress_ORG = 1
            NoENC_GZ_USER = 2
            NoENC_NOCompress_USER = 3
        End Enum
        Public Enum CHAR_TYPE
            WESTEN_CHAR = 0
            CHINESE_CHAR = 1
            OTHER = 2
            SPACE = 3
            GUILLEMET = 4
        End Enum

        ''' <summary>
        ''' ChinoisFacile (11), AllProducts (0) and any unlisted integer cast to the enum reach Case
        ''' Else and get FrDic, the same site as Peldatia. For example, Eshelper (31) gives
        ''' GoDic_ES.
        ''' </summary>
        Public Shared Function GetSoftSiteID(ProductID As TalnoViaProducts) As TalnoViaSites
            Select Case ProductID
                Case TalnoViaProducts.Peldatia
                    Return TalnoViaSites.FrDic
                Case TalnoViaProducts.Dehelper
                    Return TalnoViaSites.GoDic_DE
                Case TalnoViaProducts.Eshelper
                    Return TalnoViaSites.GoDic_ES
                Case TalnoViaProducts.Eudic
                    Return TalnoViaSites.Eudic
                Case Else
                    Return TalnoViaSites.FrDic
            End Select
        End Function
    End Class
  
    Public Class DicListClass
        Public WordShow As String
        Public RecordID As Integer

        Public Sub New(pWordShow As String, pRecordID As Integer)
            WordShow = pWordShow
            RecordID = pRecordID
        End Sub
        ''' <summary>
        ''' Returning WordShow makes any text display of the object show the word rather than the
        ''' type name.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return Me.WordShow
        End Function
     
    End Class
End Namespace
