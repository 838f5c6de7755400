Imports Newtonsoft.Json.Linq
Imports Zenvitor.CommUtilities.Base.V2.Models

Namespace Zenvitor.CommUtilities
''' <summary>
''' Product catalogue lookups, read from the embedded productinfo.json on first use.
''' </summary>
Partial Public Class CommProduct
    ''' <summary>
    ''' The catalogue ids ("id" in productinfo.json).
    ''' </summary>
    Public Enum enumProductID
        None = 0
        VideoConverterStudio = 1
        HeicConverter = 2
        DataRecovery = 3
        PhoneManager = 4
        DormemexManager = 5
    End Enum

    ''' <summary>
    ''' One language entry of a product; special (ads) editions' entries are read the same way.
    ''' </summary>
    Private Shared Function ParseProductInfoFromJson(item As JToken, isSpecial As Boolean) As CommProductInfo
        Return item.ToObject(Of CommProductInfo)()
    End Function

    ''' <summary>
    ''' The company-wide copyright, home and support links that product entries fall back on.
    ''' </summary>
    Private Shared Function GetCommProductInfo(langCode As String) As CommProductInfo
        Return New CommProductInfo() With {.Lang = langCode}
    End Function

    ''' <summary>
    ''' A product's entry for a language code ("en", "zh"...), the English one when that language
    ''' has none, or Nothing for a product not in the catalogue.
    ''' </summary>
    Public Shared Function GetProductInfo(appID As enumProductID, langCode As String) As CommProductInfo
        InitProductInfo()
        Dim items As Dictionary(Of String, CommProductInfo) = Nothing
        If m_product_detail_info Is Nothing OrElse Not m_product_detail_info.TryGetValue(CStr(CInt(appID)), items) Then Return Nothing
        If items.ContainsKey(langCode) Then Return items(langCode)
        If items.ContainsKey("en") Then Return items("en")
        Return Nothing
    End Function
End Class
End Namespace
