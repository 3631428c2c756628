Imports System.Net

Namespace Quavefen
''' <summary>
''' A WebClient whose requests accept gzip and deflate and decompress the answers.
''' </summary>
Public Class GZipWebClient
    Inherits WebClient

    Protected Overrides Function GetWebRequest(ByVal address As Uri) As WebRequest
        Dim request As WebRequest = MyBase.GetWebRequest(address)
        Dim http As HttpWebRequest = TryCast(request, HttpWebRequest)
        If http IsNot Nothing Then http.AutomaticDecompression = DecompressionMethods.GZip Or DecompressionMethods.Deflate
        Return request
    End Function
End Class

Public Class Utility
    ''' <summary>
    ''' The picture scaled to fit into 150 × 150, keeping its proportions.
    ''' </summary>
    Public Shared Function ScaleThumbnail(ByVal img As Image) As Image
        Dim scale As Double = Math.Min(150 / img.Width, 150 / img.Height)
        Dim thumb As New Bitmap(Math.Max(1, CInt(img.Width * scale)), Math.Max(1, CInt(img.Height * scale)))
        Using g As Graphics = Graphics.FromImage(thumb)
            g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
            g.DrawImage(img, 0, 0, thumb.Width, thumb.Height)
        End Using
        Return thumb
    End Function
End Class
End Namespace

Namespace Global.Quavefen.LibWeb.Models.Api
''' <summary>
''' How to call the translation service, as the bridge describes it.
''' </summary>
Public Class TranslationConfig
    Public version As Integer
    Public url As String
    Public postBody As String
    Public encoding As String
    Public httpMethod As String
    Public headKey As List(Of String)
    Public headValue As List(Of String)
End Class

Public Class TranslationResult
    Public transResult As String
End Class
End Namespace
